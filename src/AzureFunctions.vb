Imports System.IO
Imports Microsoft.WindowsAzure.Storage
Imports Microsoft.WindowsAzure.Storage.Blob
Imports Microsoft.WindowsAzure.Storage.RetryPolicies

''' <summary>
''' Every member is Shared and the class is never instantiated, so the three connection properties
''' are the only state and they are process-wide. They must be set before the first call, and every
''' caller in the process uses them. Each public method builds its own account, client, container
''' and blob references for that call and keeps none of them afterwards, so no connection object is
''' shared between calls.
''' </summary>
Public Class AzureFunctions

    ''' <summary>
    ''' Fills the {0} slot of ConnectionStringFormat. It has no default value. If the formatted
    ''' string is not a valid connection string, CloudStorageAccount.Parse throws and each method
    ''' reports AccountCreationFailure together with that exception.
    ''' </summary>
    Public Shared Property AccountName As String
    ''' <summary>
    ''' Fills the {1} slot. Parse reads it as the account's Base64 shared key. A value that is not
    ''' valid Base64 fails at Parse. A well-formed but wrong key passes Parse and fails only at the
    ''' first request to the service, which in these methods is the container check.
    ''' </summary>
    Public Shared Property AccountKey As String

    ''' <summary>
    ''' The connection string that every call formats with AccountName ({0}) and AccountKey ({1}).
    ''' The default names the public Azure endpoint; set it to point the library at another server.
    ''' </summary>
    Public Shared Property ConnectionStringFormat As String = "DefaultEndpointsProtocol=https;AccountName={0};AccountKey={1};EndpointSuffix=core.windows.net"

    ''' <summary>
    ''' This function returns yes if the container exists
    ''' </summary>
    <DebuggerNonUserCode()>
    Private Shared Function CloudBlobContainerExists(oContainer As CloudBlobContainer) As Boolean
        ' Exists sends a request to the service, and passing Nothing for the options and the
        ' operation context uses the client's defaults. Any exception, including a network or
        ' authorization error, becomes False. Callers therefore cannot tell a missing container
        ' from a failed request, and their own Catch blocks around this call do not receive errors
        ' raised by Exists.
        Try
            Return oContainer.Exists(Nothing, Nothing)
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' DebuggerNonUserCode marks the helper as non-user code, so with Just My Code the exceptions
    ''' it catches do not interrupt a debugging session. Like the container helper, it turns any
    ''' exception into False, and the callers treat False as a missing blob and go on to the
    ''' case-inverted name.
    ''' </summary>
    <DebuggerNonUserCode()>
    Private Shared Function blockBlobExists(oBlockBlob As CloudBlockBlob) As Boolean
        Try
            Return oBlockBlob.Exists(Nothing, Nothing)
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Deletes one blob and all of its snapshots, finding the name with the same case-inverted
    ''' extension fallback as the readers. The new AzureResult is returned untouched both after a
    ''' delete and when neither name exists. A missing blob is therefore not reported as an error
    ''' here, unlike in DocumentExistsInAzure.
    ''' </summary>
    Public Shared Function DeleteAzureDocument(AzureFileName As String, AzureContainerName As String) As AzureResult
        Dim r As New AzureResult
        Try
            'Parse the connection string and return a reference to the storage account.
            Dim storageConnectionString As String = String.Format(ConnectionStringFormat, AccountName, AccountKey)
            ' Each setup step below catches its own exception, stores that step's code and the
            ' exception in r, and returns at once. A later step therefore never runs with a
            ' Nothing reference from an earlier one.
            Dim storageAccount As CloudStorageAccount = Nothing

            Dim Retries As Integer = 3
            While Retries > 0
                Try
                    ' Parse only reads the string and makes no request. A connection string in the
                    ' right shape but naming the wrong account or key passes here and fails later.
                    storageAccount = CloudStorageAccount.Parse(storageConnectionString)
                    Exit While
                Catch ex As Exception
                    r.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    r.Ex = ex
                    Return r
                End Try
            End While

            If IsNothing(storageAccount) Then
                r.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return r
            End If

            'Create the blob client.
            Dim blobClient As CloudBlobClient = Nothing

            Retries = 3
            While Retries > 0
                Try
                    ' Builds a client from the parsed account without a network call. The client
                    ' carries the account's endpoint and credentials into every reference made
                    ' from it below.
                    blobClient = storageAccount.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    r.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    r.Ex = ex
                    Return r
                End Try
            End While

            If IsNothing(blobClient) Then
                r.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return r
            End If

            'Retrieve reference to a previously created container.
            Dim container As CloudBlobContainer = Nothing
            Retries = 3
            While Retries > 0
                Try
                    ' Building the container reference is also local, so the container's presence
                    ' is not known until the check that follows.
                    container = blobClient.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    r.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    r.Ex = ex
                    Return r
                End Try
            End While

            If IsNothing(container) Then
                r.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return r
            End If
            Try
                ' Because the helper swallows exceptions, a missing container, an unreachable
                ' endpoint and wrong credentials all arrive here as False and give
                ' BlobContainerExistenceFailure with no Ex. The delete never creates a container.
                If Not CloudBlobContainerExists(container) Then
                    r.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    Return r
                End If
            Catch ex As Exception
                r.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                r.Ex = ex
                Return r
            End Try

            Dim blockBlob As CloudBlockBlob = Nothing
            Try
                ' GetBlockBlobReference only builds a name-based reference. Whether a blob by that
                ' name exists is asked next.
                blockBlob = container.GetBlockBlobReference(AzureFileName)
            Catch ex As Exception
                r.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                r.Ex = ex
                Return r
            End Try

            If IsNothing(blockBlob) Then
                r.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Return r
            End If

            Try
                ' When the exact name is missing, one other name is tried: the same base name with
                ' the extension's letter case inverted. For example, scan.pdf is retried as
                ' scan.PDF and SCAN.PDF as SCAN.pdf, while scan.Pdf is neither all lower nor all
                ' upper case and ends the call. An extension with no letters, such as .123, equals
                ' its lower-case form, so the first branch rebuilds the same name and the second
                ' check fails as well.
                If Not blockBlobExists(blockBlob) Then
                    Try
                        Dim extension As String = System.IO.Path.GetExtension(AzureFileName)
                        Dim alt_filename As String = String.Empty
                        If extension = extension.ToLower() Then
                            ' Cuts extension.Length characters off the end and appends the
                            ' converted extension. For scan.pdf, the length 8 minus 4 keeps scan,
                            ' and .PDF is added, giving scan.PDF. The extension's leading dot is
                            ' part of what is cut and replaced.
                            alt_filename = AzureFileName.Substring(0, AzureFileName.Length - extension.Length) & extension.ToUpper()
                            Try
                                blockBlob = container.GetBlockBlobReference(alt_filename)
                            Catch ex As Exception
                                Return r
                            End Try
                            ' Only the alternate name's existence decides the outcome. If it is
                            ' found, blockBlob now points at that name, and the delete below
                            ' removes that blob rather than the spelling the caller passed.
                            If Not blockBlobExists(blockBlob) Then
                                Return r
                            End If
                        ElseIf extension = extension.ToUpper() Then
                            alt_filename = AzureFileName.Substring(0, AzureFileName.Length - extension.Length) & extension.ToLower()
                            Try
                                blockBlob = container.GetBlockBlobReference(alt_filename)
                            Catch ex As Exception
                                Return r
                            End Try
                            If Not blockBlobExists(blockBlob) Then
                                Return r
                            End If
                        Else
                            Return r
                        End If
                    Catch ex As Exception
                        Return r
                    End Try
                End If
            Catch ex As Exception
                Return r
            End Try
            Try
                ' IncludeSnapshots removes the base blob and all its snapshots in one request; the
                ' service rejects deleting a blob that still has snapshots unless the request says
                ' how to treat them. If the blob is gone by the time this runs, the service's
                ' error ends up here as BlockBlobFailure, without Ex.
                blockBlob.Delete(DeleteSnapshotsOption.IncludeSnapshots)
            Catch ex As Exception
                r.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Return r
            End Try

        Catch ex As Exception
            ' Catches whatever no step handles itself. One example is String.Format throwing when
            ' ConnectionStringFormat has been set to Nothing, which is reported as Unhandled with
            ' the exception.
            r.ErrorCode = AzureResult.AzureResultCode.Unhandled
            r.Ex = ex
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Reports existence only through the result code. The result is untouched when the blob or its
    ''' case-inverted name exists, and holds BlockBlobExistenceFailure when neither does. A missing
    ''' or unreachable container gives BlobContainerExistenceFailure instead, so a caller asking
    ''' whether a blob is absent must treat both codes as no.
    ''' </summary>
    Public Shared Function DocumentExistsInAzure(AzureFileName As String, AzureContainerName As String) As AzureResult
        Dim rval As New AzureResult
        Try
            'Parse the connection string and return a reference to the storage account.
            Dim storageConnectionString As String = String.Format(ConnectionStringFormat, AccountName, AccountKey)
            Dim storageAccount As CloudStorageAccount = Nothing
            Dim Retries As Integer = 3
            While Retries > 0
                Try
                    ' The setup chain matches DeleteAzureDocument step for step. Each code names
                    ' the step that failed, so a malformed connection string
                    ' (AccountCreationFailure) can be told apart from a container that is absent
                    ' or cannot be checked (BlobContainerExistenceFailure).
                    storageAccount = CloudStorageAccount.Parse(storageConnectionString)
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    rval.Ex = ex
                    Return rval
                End Try
            End While


            If IsNothing(storageAccount) Then
                rval.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return rval
            End If

            'Create the blob client.
            Dim blobClient As CloudBlobClient = Nothing

            Retries = 3
            While Retries > 0
                Try
                    blobClient = storageAccount.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    rval.Ex = ex
                    Return rval
                End Try
            End While

            If IsNothing(blobClient) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return rval
            End If

            'Retrieve reference to a previously created container.
            Dim container As CloudBlobContainer = Nothing
            Retries = 3
            While Retries > 0
                Try
                    container = blobClient.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    rval.Ex = ex
                    Return rval
                End Try
            End While

            If IsNothing(container) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return rval
            End If

            Try
                ' The container is only checked, never created. Asking about a blob in a container
                ' name that does not exist therefore returns BlobContainerExistenceFailure rather
                ' than BlockBlobExistenceFailure.
                If Not CloudBlobContainerExists(container) Then
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    Return rval
                End If
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                rval.Ex = ex
                Return rval
            End Try

            Dim blockBlob As CloudBlockBlob = Nothing
            Try
                blockBlob = container.GetBlockBlobReference(AzureFileName)
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                rval.Ex = ex
                Return rval
            End Try

            If IsNothing(blockBlob) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Return rval
            End If

            Try
                ' Same fallback as in DeleteAzureDocument, but here each dead end sets a code.
                ' BlockBlobFailure means the alternate reference could not be built, and
                ' BlockBlobExistenceFailure means neither spelling exists or the extension is
                ' mixed case.
                If Not blockBlobExists(blockBlob) Then
                    Try
                        Dim extension As String = System.IO.Path.GetExtension(AzureFileName)
                        Dim alt_filename As String = String.Empty
                        If extension = extension.ToLower() Then
                            alt_filename = AzureFileName.Substring(0, AzureFileName.Length - extension.Length) & extension.ToUpper()
                            Try
                                blockBlob = container.GetBlockBlobReference(alt_filename)
                            Catch ex As Exception
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                rval.Ex = ex
                                Return rval
                            End Try
                            ' Only the second spelling is checked here. A found blob leaves the
                            ' result untouched either way, so the result does not say which of the
                            ' two names matched.
                            If Not blockBlobExists(blockBlob) Then
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                                Return rval
                            End If
                        ElseIf extension = extension.ToUpper() Then
                            alt_filename = AzureFileName.Substring(0, AzureFileName.Length - extension.Length) & extension.ToLower()
                            Try
                                blockBlob = container.GetBlockBlobReference(alt_filename)
                            Catch ex As Exception
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                rval.Ex = ex
                                Return rval
                            End Try
                            If Not blockBlobExists(blockBlob) Then
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                                Return rval
                            End If
                        Else
                            ' Reached for a mixed-case extension such as .Pdf. No third spelling
                            ' is tried.
                            rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return rval
                        End If
                    Catch ex As Exception
                        ' An exception anywhere in the fallback is reported as a missing blob, and
                        ' Ex is not kept.
                        rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                        Return rval
                    End Try
                End If
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                rval.Ex = ex
                Return rval
            End Try

        Catch ex As Exception
            rval.ErrorCode = AzureResult.AzureResultCode.Unhandled
            rval.Ex = ex
        End Try
        ' Reaching this Return with no code set means the blob was found under one of the two
        ' names.
        Return rval
    End Function


    ''' <summary>
    ''' Downloads the blob to DownloadFileName inside DownloadFilePath only when the local copy is
    ''' missing or older than the blob. It then stamps the file with the blob's times so that a
    ''' later call can skip an unchanged blob. A WPF wait cursor is shown while it runs and the
    ''' previous one is put back in Finally, which also runs on every early Return inside the Try. A
    ''' skipped download returns the result untouched, the same as a finished one.
    ''' </summary>
    Public Shared Function DownloadDocumentFromAzureIfNewer(AzureFileName As String, AzureContainerName As String, DownloadFilePath As String, DownloadFileName As String) As AzureResult
        Dim rval As New AzureResult
        ' Holds whatever override was in place before the call. Nothing means there was none, and
        ' restoring Nothing removes the wait cursor.
        Dim orig_cursor As System.Windows.Input.Cursor = Nothing
        Try
            ' Any exception from reading or setting the override is ignored, and the download goes
            ' on without a cursor change.
            orig_cursor = System.Windows.Input.Mouse.OverrideCursor
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
        Catch ex As Exception

        End Try
        Try
            'Parse the connection string and return a reference to the storage account.
            Dim storageConnectionString As String = String.Format(ConnectionStringFormat, AccountName, AccountKey)
            Dim storageAccount As CloudStorageAccount = Nothing
            Dim Retries As Integer = 3
            While Retries > 0
                Try
                    storageAccount = CloudStorageAccount.Parse(storageConnectionString)
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    rval.Ex = ex
                    Return rval
                End Try
            End While

            If IsNothing(storageAccount) Then
                rval.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return rval
            End If

            'Create the blob client.
            Dim blobClient As CloudBlobClient = Nothing

            Retries = 3
            While Retries > 0
                Try
                    blobClient = storageAccount.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    rval.Ex = ex
                    Return rval
                End Try
            End While

            If IsNothing(blobClient) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return rval
            End If

            'Retrieve reference to a previously created container.
            Dim container As CloudBlobContainer = Nothing
            Retries = 3
            While Retries > 0
                Try
                    container = blobClient.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    rval.Ex = ex
                    Return rval
                End Try
            End While

            If IsNothing(container) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return rval
            End If

            Try
                ' A missing container ends the call before any local file is touched, so an
                ' existing local copy is left as it is.
                If Not CloudBlobContainerExists(container) Then
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    Return rval
                End If
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                rval.Ex = ex
                Return rval
            End Try

            Dim blockBlob As CloudBlockBlob = Nothing
            Try
                blockBlob = container.GetBlockBlobReference(AzureFileName)
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                rval.Ex = ex
                Return rval
            End Try

            If IsNothing(blockBlob) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Return rval
            End If

            Try
                ' Same case-inverted lookup as DocumentExistsInAzure. When the alternate name is
                ' found, that blob's content and times are downloaded, but they are still saved
                ' under DownloadFileName.
                If Not blockBlobExists(blockBlob) Then
                    Try
                        Dim extension As String = System.IO.Path.GetExtension(AzureFileName)
                        Dim alt_filename As String = String.Empty
                        If extension = extension.ToLower() Then
                            alt_filename = AzureFileName.Substring(0, AzureFileName.Length - extension.Length) & extension.ToUpper()
                            Try
                                blockBlob = container.GetBlockBlobReference(alt_filename)
                            Catch ex As Exception
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                rval.Ex = ex
                                Return rval
                            End Try
                            If Not blockBlobExists(blockBlob) Then
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                                Return rval
                            End If
                        ElseIf extension = extension.ToUpper() Then
                            alt_filename = AzureFileName.Substring(0, AzureFileName.Length - extension.Length) & extension.ToLower()
                            Try
                                blockBlob = container.GetBlockBlobReference(alt_filename)
                            Catch ex As Exception
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                rval.Ex = ex
                                Return rval
                            End Try
                            If Not blockBlobExists(blockBlob) Then
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                                Return rval
                            End If
                        Else
                            rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return rval
                        End If
                    Catch ex As Exception
                        rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                        Return rval
                    End Try
                End If
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                rval.Ex = ex
                Return rval
            End Try

            ' DateTime.MinValue marks a time as unknown. Each property read below may fail, for
            ' example when LastModified holds no value and .Value throws, and the marker is then
            ' left in place.
            Dim LastModifiedDate As DateTime = DateTime.MinValue
            Dim CreatedDate As DateTime = DateTime.MinValue
            Dim DownloadFile As Boolean = False
            Try
                ' DateTimeOffset.DateTime keeps the clock time stored in the offset value and
                ' drops the offset. That value is compared as-is with the local file's write time
                ' below.
                LastModifiedDate = blockBlob.Properties.LastModified.Value.DateTime
            Catch ex As Exception

            End Try
            Try
                CreatedDate = blockBlob.Properties.Created.Value.DateTime
            Catch ex As Exception

            End Try
            ' Decides whether to download. An unknown blob time means download; no local file
            ' means download; a local write time earlier than the blob time means download; an
            ' equal or later time means skip. For example, a local time of 09:00 against a blob
            ' time of 10:00 downloads and then stamps the file with 10:00. On the next call
            ' Compare returns 0, so the download is skipped.
            If DateTime.Compare(LastModifiedDate, DateTime.MinValue) = 0 Then
                DownloadFile = True
            Else
                ' IO.Path.Combine joins the folder and the name. If DownloadFileName is itself a
                ' rooted path, Combine returns it alone and DownloadFilePath is not used.
                If Not IO.File.Exists(IO.Path.Combine(DownloadFilePath, DownloadFileName)) Then
                    DownloadFile = True
                Else
                    If DateTime.Compare(IO.File.GetLastWriteTime(IO.Path.Combine(DownloadFilePath, DownloadFileName)), LastModifiedDate) < 0 Then
                        DownloadFile = True
                    End If
                End If
            End If
            Dim FileSize As Long = 0
            If DownloadFile Then
                Try
                    ' The length is read from the reference. If reading it throws, FileSize stays
                    ' 0, which selects the memory path below.
                    FileSize = blockBlob.Properties.Length
                Catch ex As Exception

                End Try
                ' Blobs under 10,000,000 bytes are buffered in memory and written by
                ' SaveMemoryStream, and the rest are streamed to the file with DownloadToFile. For
                ' example, 9,999,999 bytes goes through memory, while exactly 10,000,000 goes
                ' straight to the file.
                If FileSize < 10000000 Then
                    Dim ms As IO.MemoryStream = Nothing
                    Try
                        ms = New IO.MemoryStream
                    Catch ex As Exception
                        rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamFailure
                        rval.Ex = ex
                        Return rval
                    End Try

                    Try
                        ' DownloadToStream writes from the stream's current position, which is 0
                        ' for a new MemoryStream, and leaves the position at the end.
                        ' SaveMemoryStream writes the whole buffer whatever the position is, so no
                        ' rewind is needed.
                        blockBlob.DownloadToStream(ms)
                    Catch ex As Exception
                        ' A MemoryStream holds no operating-system handle, so Close and Dispose
                        ' here only release the buffer. Each is wrapped on its own so that the
                        ' error code is still set if either throws.
                        Try
                            ms.Close()
                        Catch ex2 As Exception
                        End Try
                        Try
                            ms.Dispose()
                        Catch ex2 As Exception
                        End Try
                        ms = Nothing
                        rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamFailure
                        rval.Ex = ex
                        Return rval
                    End Try
                    ' A zero-length download is treated as a failure and nothing is written. An
                    ' existing local file is therefore not replaced by an empty one, and an empty
                    ' blob reports BlockBlobRetrievalStreamIsEmptyFailure.
                    If (ms.Length > 0) Then
                        Try
                            ' The local file is opened only after the whole blob is in memory. A
                            ' failed or empty download therefore leaves any existing local file
                            ' unchanged.
                            SaveMemoryStream(ms, IO.Path.Combine(DownloadFilePath, DownloadFileName))
                        Catch ex As Exception
                            Try
                                ms.Close()
                            Catch ex2 As Exception
                            End Try
                            Try
                                ms.Dispose()
                            Catch ex2 As Exception
                            End Try
                            rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalFileFailure
                            rval.Ex = ex
                            Return rval
                        End Try
                    Else
                        Try
                            ms.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            ms.Dispose()
                        Catch ex As Exception

                        End Try
                        ms = Nothing
                        rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamIsEmptyFailure
                        Return rval
                    End If
                    Try
                        ms.Close()
                    Catch ex As Exception

                    End Try
                    Try
                        ms.Dispose()
                    Catch ex As Exception

                    End Try
                Else
                    Try
                        ' FileMode.Create replaces an existing file. Unlike SaveMemoryStream,
                        ' nothing here creates a missing folder first. Any failure is reported as
                        ' BlockBlobRetrievalFileFailure with the exception.
                        blockBlob.DownloadToFile(IO.Path.Combine(DownloadFilePath, DownloadFileName), FileMode.Create)
                    Catch ex As Exception
                        rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalFileFailure
                        rval.Ex = ex
                        Return rval
                    End Try
                End If
                Try
                    ' Copying the blob time onto the file is what lets the next call's comparison
                    ' skip an unchanged blob. It is done only when the time was known. If it
                    ' fails, the error is ignored and the file keeps the write time of the
                    ' download itself.
                    If Not DateTime.Compare(LastModifiedDate, DateTime.MinValue) = 0 Then
                        IO.File.SetLastWriteTime(IO.Path.Combine(DownloadFilePath, DownloadFileName), LastModifiedDate)
                    End If
                Catch ex As Exception
                End Try
                Try
                    If Not DateTime.Compare(CreatedDate, DateTime.MinValue) = 0 Then
                        ' The newer-than comparison never reads the creation time. It is copied
                        ' only when the blob reported one.
                        IO.File.SetCreationTime(IO.Path.Combine(DownloadFilePath, DownloadFileName), CreatedDate)
                    End If
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            ' Failures that no step catches, such as one from File.Exists or GetLastWriteTime, end
            ' here as Unhandled with the exception.
            rval.ErrorCode = AzureResult.AzureResultCode.Unhandled
            rval.Ex = ex
        Finally
            ' Runs after every Return inside the Try as well as after the normal path, so the
            ' cursor saved at the start is put back on each of these exits.
            System.Windows.Input.Mouse.OverrideCursor = orig_cursor
        End Try
        Return rval
    End Function

    ''' <summary>
    ''' Works like the four-argument overload, except that DownloadTimeoutSeconds changes both the
    ''' size split and the request. With 0, the blob length is read and the split at 10,000,000
    ''' bytes applies as before. A positive value skips the length read, so FileSize stays 0 and
    ''' every blob goes through memory in one attempt bounded by that many seconds. A negative value
    ''' also skips the length read but downloads with the default options.
    ''' </summary>
    Public Shared Function DownloadDocumentFromAzureIfNewer(AzureFileName As String, AzureContainerName As String, DownloadTimeoutSeconds As Integer, DownloadFilePath As String, DownloadFileName As String) As AzureResult
        Dim rval As New AzureResult
        Dim orig_cursor As System.Windows.Input.Cursor = Nothing
        Try
            orig_cursor = System.Windows.Input.Mouse.OverrideCursor
            ' Same wait-cursor handling as the other overload, and any exception here is likewise
            ' ignored.
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
        Catch ex As Exception

        End Try
        Try
            'Parse the connection string and return a reference to the storage account.
            Dim storageConnectionString As String = String.Format(ConnectionStringFormat, AccountName, AccountKey)
            Dim storageAccount As CloudStorageAccount = Nothing
            Dim Retries As Integer = 3
            While Retries > 0
                Try
                    storageAccount = CloudStorageAccount.Parse(storageConnectionString)
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    rval.Ex = ex
                    Return rval
                End Try
            End While

            If IsNothing(storageAccount) Then
                rval.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return rval
            End If

            'Create the blob client.
            Dim blobClient As CloudBlobClient = Nothing

            Retries = 3
            While Retries > 0
                Try
                    blobClient = storageAccount.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    rval.Ex = ex
                    Return rval
                End Try
            End While

            If IsNothing(blobClient) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return rval
            End If

            'Retrieve reference to a previously created container.
            Dim container As CloudBlobContainer = Nothing
            Retries = 3
            While Retries > 0
                Try
                    container = blobClient.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    rval.Ex = ex
                    Return rval
                End Try
            End While

            If IsNothing(container) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return rval
            End If

            Try
                ' As in the other readers, a container that is missing or cannot be checked ends
                ' the call, and nothing is created.
                If Not CloudBlobContainerExists(container) Then
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    Return rval
                End If
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                rval.Ex = ex
                Return rval
            End Try

            Dim blockBlob As CloudBlockBlob = Nothing
            Try
                blockBlob = container.GetBlockBlobReference(AzureFileName)
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                rval.Ex = ex
                Return rval
            End Try

            If IsNothing(blockBlob) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Return rval
            End If

            Try
                ' Same case-inverted fallback and codes as the four-argument overload. The
                ' alternate blob, if found, is the one downloaded under DownloadFileName.
                If Not blockBlobExists(blockBlob) Then
                    Try
                        Dim extension As String = System.IO.Path.GetExtension(AzureFileName)
                        Dim alt_filename As String = String.Empty
                        If extension = extension.ToLower() Then
                            alt_filename = AzureFileName.Substring(0, AzureFileName.Length - extension.Length) & extension.ToUpper()
                            Try
                                blockBlob = container.GetBlockBlobReference(alt_filename)
                            Catch ex As Exception
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                rval.Ex = ex
                                Return rval
                            End Try
                            If Not blockBlobExists(blockBlob) Then
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                                Return rval
                            End If
                        ElseIf extension = extension.ToUpper() Then
                            alt_filename = AzureFileName.Substring(0, AzureFileName.Length - extension.Length) & extension.ToLower()
                            Try
                                blockBlob = container.GetBlockBlobReference(alt_filename)
                            Catch ex As Exception
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                rval.Ex = ex
                                Return rval
                            End Try
                            If Not blockBlobExists(blockBlob) Then
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                                Return rval
                            End If
                        Else
                            rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return rval
                        End If
                    Catch ex As Exception
                        rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                        Return rval
                    End Try
                End If
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                rval.Ex = ex
                Return rval
            End Try

            Dim LastModifiedDate As DateTime = DateTime.MinValue
            Dim CreatedDate As DateTime = DateTime.MinValue
            Dim DownloadFile As Boolean = False
            Try
                LastModifiedDate = blockBlob.Properties.LastModified.Value.DateTime
            Catch ex As Exception

            End Try
            Try
                CreatedDate = blockBlob.Properties.Created.Value.DateTime
            Catch ex As Exception

            End Try
            ' Same freshness rule as the other overload. The timeout does not apply to the
            ' existence checks above, which pass Nothing for their options, or to these property
            ' reads.
            If DateTime.Compare(LastModifiedDate, DateTime.MinValue) = 0 Then
                DownloadFile = True
            Else
                If Not IO.File.Exists(IO.Path.Combine(DownloadFilePath, DownloadFileName)) Then
                    DownloadFile = True
                Else
                    If DateTime.Compare(IO.File.GetLastWriteTime(IO.Path.Combine(DownloadFilePath, DownloadFileName)), LastModifiedDate) < 0 Then
                        DownloadFile = True
                    End If
                End If
            End If
            Dim FileSize As Long = 0
            If DownloadFile Then
                ' Only the zero case reads Length. With 30, for example, the size is never read,
                ' so even a large blob is buffered whole in memory.
                If DownloadTimeoutSeconds = 0 Then
                    Try
                        FileSize = blockBlob.Properties.Length
                    Catch ex As Exception

                    End Try
                End If
                ' With a positive timeout, FileSize is still 0 here, so this branch is taken for
                ' every blob size.
                If FileSize < 10000000 Then
                    Dim ms As IO.MemoryStream = Nothing
                    Try
                        ms = New IO.MemoryStream
                    Catch ex As Exception
                        rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamFailure
                        rval.Ex = ex
                        Return rval
                    End Try

                    Try
                        If DownloadTimeoutSeconds > 0 Then
                            ' ServerTimeout asks the service to end the request after the given
                            ' time. MaximumExecutionTime caps the whole client-side operation.
                            ' NoRetry means a single timeout or transient error ends the call,
                            ' reported as BlockBlobRetrievalStreamFailure. For example, 30 gives
                            ' both limits 30 seconds and allows no second attempt.
                            Dim opts As New BlobRequestOptions
                            opts.ServerTimeout = TimeSpan.FromSeconds(DownloadTimeoutSeconds)
                            opts.MaximumExecutionTime = TimeSpan.FromSeconds(DownloadTimeoutSeconds)
                            opts.RetryPolicy = New NoRetry
                            ' The two Nothing arguments are the access condition and the operation
                            ' context, so no condition is placed on the blob.
                            blockBlob.DownloadToStream(ms, Nothing, opts, Nothing)
                        Else
                            ' Zero or a negative value uses the client's default timeouts and
                            ' retry policy.
                            blockBlob.DownloadToStream(ms)
                        End If
                    Catch ex As Exception
                        Try
                            ms.Close()
                        Catch ex2 As Exception
                        End Try
                        Try
                            ms.Dispose()
                        Catch ex2 As Exception
                        End Try
                        ms = Nothing
                        rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamFailure
                        rval.Ex = ex
                        Return rval
                    End Try
                    ' As in the other overload, an empty download is an error and no file is
                    ' written.
                    If (ms.Length > 0) Then
                        Try
                            SaveMemoryStream(ms, IO.Path.Combine(DownloadFilePath, DownloadFileName))
                        Catch ex As Exception
                            Try
                                ms.Close()
                            Catch ex2 As Exception
                            End Try
                            Try
                                ms.Dispose()
                            Catch ex2 As Exception
                            End Try
                            rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalFileFailure
                            rval.Ex = ex
                            Return rval
                        End Try
                    Else
                        Try
                            ms.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            ms.Dispose()
                        Catch ex As Exception

                        End Try
                        ms = Nothing
                        rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamIsEmptyFailure
                        Return rval
                    End If
                    Try
                        ms.Close()
                    Catch ex As Exception

                    End Try
                    Try
                        ms.Dispose()
                    Catch ex As Exception

                    End Try
                Else
                    Try
                        ' Reached only when DownloadTimeoutSeconds is 0 and the length is at least
                        ' 10,000,000 bytes. This transfer uses the default options, not a timeout.
                        blockBlob.DownloadToFile(IO.Path.Combine(DownloadFilePath, DownloadFileName), FileMode.Create)
                    Catch ex As Exception
                        rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalFileFailure
                        rval.Ex = ex
                        Return rval
                    End Try
                End If
                Try
                    If Not DateTime.Compare(LastModifiedDate, DateTime.MinValue) = 0 Then
                        ' The same time stamping as the other overload, and it is what the next
                        ' comparison relies on.
                        IO.File.SetLastWriteTime(IO.Path.Combine(DownloadFilePath, DownloadFileName), LastModifiedDate)
                    End If
                Catch ex As Exception
                End Try
                Try
                    If Not DateTime.Compare(CreatedDate, DateTime.MinValue) = 0 Then
                        IO.File.SetCreationTime(IO.Path.Combine(DownloadFilePath, DownloadFileName), CreatedDate)
                    End If
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            rval.ErrorCode = AzureResult.AzureResultCode.Unhandled
            rval.Ex = ex
        Finally
            ' Puts back the cursor saved at the start on every exit from the Try.
            System.Windows.Input.Mouse.OverrideCursor = orig_cursor
        End Try
        Return rval
    End Function


    ''' <summary>
    ''' Always downloads, with no freshness check and no cursor change, and afterwards stamps only
    ''' the last write time. The size split uses greater-than. Blobs over 10,000,000 bytes go to
    ''' DownloadToFile, and exactly 10,000,000 is buffered, one byte more than the IfNewer overloads
    ''' buffer.
    ''' </summary>
    Public Shared Function DownloadDocumentFromAzure(AzureFileName As String, AzureContainerName As String, DownloadFilePath As String, DownloadFileName As String) As AzureResult
        Dim rval As New AzureResult
        Try
            'Parse the connection string and return a reference to the storage account.
            Dim storageConnectionString As String = String.Format(ConnectionStringFormat, AccountName, AccountKey)
            Dim storageAccount As CloudStorageAccount = Nothing
            Dim Retries As Integer = 3
            While Retries > 0
                Try
                    storageAccount = CloudStorageAccount.Parse(storageConnectionString)
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    rval.Ex = ex
                    Return rval
                End Try
            End While

            If IsNothing(storageAccount) Then
                rval.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return rval
            End If

            'Create the blob client.
            Dim blobClient As CloudBlobClient = Nothing

            Retries = 3
            While Retries > 0
                Try
                    blobClient = storageAccount.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    rval.Ex = ex
                    Return rval
                End Try
            End While

            If IsNothing(blobClient) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return rval
            End If

            'Retrieve reference to a previously created container.
            Dim container As CloudBlobContainer = Nothing
            Retries = 3
            While Retries > 0
                Try
                    container = blobClient.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    rval.Ex = ex
                    Return rval
                End Try
            End While

            If IsNothing(container) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return rval
            End If

            Try
                If Not CloudBlobContainerExists(container) Then
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    Return rval
                End If
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                rval.Ex = ex
                Return rval
            End Try

            Dim blockBlob As CloudBlockBlob = Nothing
            Try
                blockBlob = container.GetBlockBlobReference(AzureFileName)
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                rval.Ex = ex
                Return rval
            End Try

            If IsNothing(blockBlob) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Return rval
            End If

            Try
                If Not blockBlobExists(blockBlob) Then
                    Try
                        Dim extension As String = System.IO.Path.GetExtension(AzureFileName)
                        Dim alt_filename As String = String.Empty
                        If extension = extension.ToLower() Then
                            alt_filename = AzureFileName.Substring(0, AzureFileName.Length - extension.Length) & extension.ToUpper()
                            Try
                                blockBlob = container.GetBlockBlobReference(alt_filename)
                            Catch ex As Exception
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                rval.Ex = ex
                                Return rval
                            End Try
                            If Not blockBlobExists(blockBlob) Then
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                                Return rval
                            End If
                        ElseIf extension = extension.ToUpper() Then
                            alt_filename = AzureFileName.Substring(0, AzureFileName.Length - extension.Length) & extension.ToLower()
                            Try
                                blockBlob = container.GetBlockBlobReference(alt_filename)
                            Catch ex As Exception
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                rval.Ex = ex
                                Return rval
                            End Try
                            If Not blockBlobExists(blockBlob) Then
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                                Return rval
                            End If
                        Else
                            rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            Return rval
                        End If
                    Catch ex As Exception
                        rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                        Return rval
                    End Try
                End If
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                rval.Ex = ex
                Return rval
            End Try

            Dim msdata As MemoryStream = Nothing
            Dim LastModifiedDate As DateTime = DateTime.MinValue
            Try
                ' A time that cannot be read stays DateTime.MinValue, which later skips the
                ' stamping step.
                LastModifiedDate = blockBlob.Properties.LastModified.Value.DateTime
            Catch ex As Exception

            End Try
            ' Neither the length read nor DownloadToFile has its own Try. An exception from either
            ' goes to the outer handler and is reported as Unhandled, not as a retrieval code.
            If blockBlob.Properties.Length > 10000000 Then
                ' FileMode.Create replaces an existing file, and the folder must already exist,
                ' because only the memory path creates folders.
                blockBlob.DownloadToFile(IO.Path.Combine(DownloadFilePath, DownloadFileName), FileMode.Create)
            Else
                Try
                    msdata = New MemoryStream
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamFailure
                    rval.Ex = ex
                    Return rval
                End Try

                Try
                    ' Buffers the whole blob before touching the local file, so a failed transfer
                    ' leaves the old file in place.
                    blockBlob.DownloadToStream(msdata)
                Catch ex As Exception
                    Try
                        msdata.Close()
                    Catch ex2 As Exception
                    End Try
                    Try
                        msdata.Dispose()
                    Catch ex2 As Exception
                    End Try
                    msdata = Nothing
                    rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamFailure
                    rval.Ex = ex
                    Return rval
                End Try
                ' An empty blob reports BlockBlobRetrievalStreamIsEmptyFailure and writes nothing.
                If (msdata.Length > 0) Then
                    Try
                        SaveMemoryStream(msdata, IO.Path.Combine(DownloadFilePath, DownloadFileName))
                    Catch ex As Exception
                        Try
                            msdata.Close()
                        Catch ex2 As Exception
                        End Try
                        Try
                            msdata.Dispose()
                        Catch ex2 As Exception
                        End Try
                        rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalFileFailure
                        rval.Ex = ex
                        Return rval
                    End Try
                Else
                    Try
                        msdata.Close()
                    Catch ex As Exception

                    End Try
                    Try
                        msdata.Dispose()
                    Catch ex As Exception

                    End Try
                    msdata = Nothing
                    rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobRetrievalStreamIsEmptyFailure
                    Return rval
                End If
                Try
                    msdata.Close()
                Catch ex As Exception

                End Try
                Try
                    msdata.Dispose()
                Catch ex As Exception

                End Try
            End If

            Try
                ' Only the write time is copied. The file's creation time stays whatever the write
                ' gave it.
                If Not DateTime.Compare(LastModifiedDate, DateTime.MinValue) = 0 Then
                    IO.File.SetLastWriteTime(IO.Path.Combine(DownloadFilePath, DownloadFileName), LastModifiedDate)
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' Catches whatever no step handles itself and reports it as Unhandled with the
            ' exception.
            rval.ErrorCode = AzureResult.AzureResultCode.Unhandled
            rval.Ex = ex
        End Try
        Return rval
    End Function

    ''' <summary>
    ''' Uploads with no extra metadata. The LastModified key is still written from the source file's
    ''' write time.
    ''' </summary>
    Public Shared Function UploadDocumentToAzure(SourcePath As String, Destination As String, AzureContainerName As String) As AzureResult
        Return UploadDocumentToAzure(SourcePath, Destination, AzureContainerName, Nothing)
    End Function
    ''' <summary>
    ''' Uploads SourcePath as Destination, creating the container if it is missing, then writes
    ''' LastModified and the given metadata. The result reflects the file open, the setup steps, the
    ''' upload and the metadata step.
    ''' </summary>
    Public Shared Function UploadDocumentToAzure(SourcePath As String, Destination As String, AzureContainerName As String, oMetadata As AzureMetaData) As AzureResult
        Dim rval As New AzureResult
        ' Declared outside the Try so that the Finally can close it.
        Dim fileStream As Stream = Nothing
        Try
            'Parse the connection string and return a reference to the storage account.
            Dim storageConnectionString As String = String.Format(ConnectionStringFormat, AccountName, AccountKey)
            Try

                ' The source is opened before any storage step, so a missing or locked file fails
                ' at once with SourceFileFailure and no request is made. FileShare.ReadWrite lets
                ' the file be read while other processes hold it open for reading or writing.
                fileStream = System.IO.File.Open(SourcePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.SourceFileFailure
                rval.Ex = ex
                Return rval
            End Try

            Dim storageAccount As CloudStorageAccount = Nothing
            Dim Retries As Integer = 3
            While Retries > 0
                Try
                    storageAccount = CloudStorageAccount.Parse(storageConnectionString)
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    rval.Ex = ex
                    Try
                        ' On this and every later early exit, the source handle is released before
                        ' returning, and fileStream is set to Nothing so that the Finally skips
                        ' it.
                        If fileStream IsNot Nothing Then
                            fileStream.Close()
                        End If
                    Catch
                    End Try
                    Try
                        If fileStream IsNot Nothing Then
                            fileStream.Dispose()
                        End If
                    Catch
                    End Try
                    fileStream = Nothing
                    Return rval
                End Try
            End While

            If IsNothing(storageAccount) Then
                rval.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Try
                    If fileStream IsNot Nothing Then
                        fileStream.Close()
                    End If
                Catch
                End Try
                Try
                    If fileStream IsNot Nothing Then
                        fileStream.Dispose()
                    End If
                Catch
                End Try
                fileStream = Nothing
                Return rval
            End If

            'Create the blob client.
            Dim blobClient As CloudBlobClient = Nothing

            Retries = 3
            While Retries > 0
                Try
                    blobClient = storageAccount.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    rval.Ex = ex
                    Try
                        If fileStream IsNot Nothing Then
                            fileStream.Close()
                        End If
                    Catch
                    End Try
                    Try
                        If fileStream IsNot Nothing Then
                            fileStream.Dispose()
                        End If
                    Catch
                    End Try
                    fileStream = Nothing
                    Return rval
                End Try
            End While

            If IsNothing(blobClient) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Try
                    If fileStream IsNot Nothing Then
                        fileStream.Close()
                    End If
                Catch
                End Try
                Try
                    If fileStream IsNot Nothing Then
                        fileStream.Dispose()
                    End If
                Catch
                End Try
                fileStream = Nothing
                Return rval
            End If

            'Retrieve reference to a previously created container.
            Dim container As CloudBlobContainer = Nothing
            Retries = 3
            While Retries > 0
                Try
                    container = blobClient.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    rval.Ex = ex
                    Try
                        If fileStream IsNot Nothing Then
                            fileStream.Close()
                        End If
                    Catch
                    End Try
                    Try
                        If fileStream IsNot Nothing Then
                            fileStream.Dispose()
                        End If
                    Catch
                    End Try
                    fileStream = Nothing
                    Return rval
                End Try
            End While

            If IsNothing(container) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Try
                    If fileStream IsNot Nothing Then
                        fileStream.Close()
                    End If
                Catch
                End Try
                Try
                    If fileStream IsNot Nothing Then
                        fileStream.Dispose()
                    End If
                Catch
                End Try
                fileStream = Nothing
                Return rval
            End If
            Try
                ' A missing container is created rather than treated as a failure, so the first
                ' upload into a new container name succeeds. CreateIfNotExists also succeeds if
                ' another caller creates the container between the check and this call. Because
                ' the helper turns request errors into False, a failed check also leads here, and
                ' the create then reports that error.
                If Not CloudBlobContainerExists(container) Then
                    Try
                        ' Creates the container with no public access, like GetOrCreateAzureContainer,
                        ' so a blob can be read only with the account's credentials.
                        container.CreateIfNotExists(BlobContainerPublicAccessType.Off, Nothing, Nothing)
                    Catch ex As Exception
                        rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                        rval.Ex = ex
                        Try
                            If fileStream IsNot Nothing Then
                                fileStream.Close()
                            End If
                        Catch
                        End Try
                        Try
                            If fileStream IsNot Nothing Then
                                fileStream.Dispose()
                            End If
                        Catch
                        End Try
                        fileStream = Nothing
                        Return rval
                    End Try
                End If
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                rval.Ex = ex
                Try
                    If fileStream IsNot Nothing Then
                        fileStream.Close()
                    End If
                Catch
                End Try
                Try
                    If fileStream IsNot Nothing Then
                        fileStream.Dispose()
                    End If
                Catch
                End Try
                fileStream = Nothing
                Return rval
            End Try


            Dim blockBlob As CloudBlockBlob = Nothing
            Try
                ' Destination is used exactly as given, with no case-inverted lookup. Blob names
                ' are case-sensitive, so uploading scan.PDF next to an existing scan.pdf makes a
                ' second blob.
                blockBlob = container.GetBlockBlobReference(Destination)
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                rval.Ex = ex
                Try
                    If fileStream IsNot Nothing Then
                        fileStream.Close()
                    End If
                Catch
                End Try
                Try
                    If fileStream IsNot Nothing Then
                        fileStream.Dispose()
                    End If
                Catch
                End Try
                fileStream = Nothing
                Return rval
            End Try


            If IsNothing(blockBlob) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Try
                    If fileStream IsNot Nothing Then
                        fileStream.Close()
                    End If
                Catch
                End Try
                Try
                    If fileStream IsNot Nothing Then
                        fileStream.Dispose()
                    End If
                Catch
                End Try
                fileStream = Nothing
                Return rval
            End If


            Try
                ' UploadFromStream reads from the stream's current position, the start of the
                ' freshly opened file, to its end. It replaces any existing blob of that name
                ' along with its metadata, which is why the metadata is written again below.
                blockBlob.UploadFromStream(fileStream)
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                rval.Ex = ex
                Try
                    If fileStream IsNot Nothing Then
                        fileStream.Close()
                    End If
                Catch
                End Try
                Try
                    If fileStream IsNot Nothing Then
                        fileStream.Dispose()
                    End If
                Catch
                End Try
                fileStream = Nothing
                Return rval
            End Try


            Dim strModified As String = String.Empty
            Try
                ' Formats the source's local write time with the pattern that GetDocumentFileTime
                ' parses back. For example, a write at 14:05:09 ends the 14-digit string with
                ' 140509. If the time cannot be read, the string stays empty and the key is not
                ' written.
                strModified = Format(System.IO.File.GetLastWriteTime(SourcePath), "yyyyMMddHHmmss")
            Catch ex As Exception

            End Try
            Try
                Dim bChanged As Boolean = False
                If Not String.IsNullOrEmpty(strModified) Then
                    ' Checking ContainsKey before choosing between the indexer and Add is used for
                    ' every key. It updates an entry that is already present without the
                    ' duplicate-key error that Add would raise.
                    If blockBlob.Metadata.ContainsKey("LastModified") Then
                        blockBlob.Metadata("LastModified") = strModified
                    Else
                        blockBlob.Metadata.Add("LastModified", strModified)
                    End If
                    bChanged = True
                End If
                If oMetadata IsNot Nothing Then
                    ' Keys from oMetadata are applied after LastModified. A LastModified entry in
                    ' oMetadata therefore replaces the file time, or removes it if its value is
                    ' blank.
                    For Each key As String In oMetadata.Keys
                        Dim value As String = String.Empty
                        Try
                            value = oMetadata.GetMetaData(key, String.Empty)
                        Catch ex As Exception

                        End Try
                        ' A value that is empty after trimming removes the key instead of storing
                        ' it. Keys must meet the service's metadata naming rules (valid C#
                        ' identifiers), or SetMetadata fails and the upload reports it below.
                        value = value.Trim
                        If Not String.IsNullOrEmpty(value) Then
                            If blockBlob.Metadata.ContainsKey(key) Then
                                blockBlob.Metadata(key) = value
                            Else
                                blockBlob.Metadata.Add(key, value)
                            End If
                        Else
                            If blockBlob.Metadata.ContainsKey(key) Then
                                blockBlob.Metadata.Remove(key)
                            End If
                        End If
                        ' bChanged is set for every key, removals included. Any non-empty
                        ' oMetadata therefore leads to a SetMetadata call even when nothing
                        ' differs from the server.
                        bChanged = True
                    Next
                End If
                If bChanged Then
                    ' SetMetadata sends this reference's whole Metadata set, which holds only the
                    ' keys added above. A failure here reports BlockBlobFailure, though the
                    ' content is already uploaded.
                    blockBlob.SetMetadata()
                End If

            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                rval.Ex = ex
            End Try


        Catch ex As Exception
            ' Catches whatever no step handles itself, such as a failed String.Format, and reports
            ' it as Unhandled with the exception.
            rval.ErrorCode = AzureResult.AzureResultCode.Unhandled
            rval.Ex = ex
        Finally
            ' Releases the source handle on the normal path and after Unhandled. Early exits have
            ' already set fileStream to Nothing, so those are skipped here.
            Try
                If fileStream IsNot Nothing Then
                    fileStream.Close()
                End If
            Catch
            End Try
            Try
                If fileStream IsNot Nothing Then
                    fileStream.Dispose()
                End If
            Catch
            End Try
            fileStream = Nothing
        End Try
        Return rval
    End Function


    ''' <summary>
    ''' Rewrites LastModified and the given keys on a blob without uploading content. A missing
    ''' container is created first, with no public access, as the upload does.
    ''' </summary>
    Public Shared Function UpdateDocumentMetadataToAzure(Destination As String, AzureContainerName As String, oMetadata As AzureMetaData) As AzureResult
        Dim rval As New AzureResult
        Try
            'Parse the connection string and return a reference to the storage account.
            Dim storageConnectionString As String = String.Format(ConnectionStringFormat, AccountName, AccountKey)
            Dim storageAccount As CloudStorageAccount = Nothing
            Dim Retries As Integer = 3
            While Retries > 0
                Try
                    storageAccount = CloudStorageAccount.Parse(storageConnectionString)
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    rval.Ex = ex
                    Return rval
                End Try
            End While

            If IsNothing(storageAccount) Then
                rval.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return rval
            End If

            'Create the blob client.
            Dim blobClient As CloudBlobClient = Nothing

            Retries = 3
            While Retries > 0
                Try
                    blobClient = storageAccount.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    rval.Ex = ex
                    Return rval
                End Try
            End While

            If IsNothing(blobClient) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return rval
            End If

            'Retrieve reference to a previously created container.
            Dim container As CloudBlobContainer = Nothing
            Retries = 3
            While Retries > 0
                Try
                    container = blobClient.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    rval.Ex = ex
                    Return rval
                End Try
            End While

            If IsNothing(container) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return rval
            End If
            Try
                ' A newly created container holds no blob, so a call that creates one here ends at
                ' FetchAttributes below with BlockBlobExistenceFailure.
                If Not CloudBlobContainerExists(container) Then
                    Try
                        container.CreateIfNotExists(BlobContainerPublicAccessType.Off, Nothing, Nothing)
                    Catch ex As Exception
                        rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                        rval.Ex = ex
                        Return rval
                    End Try
                End If
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                rval.Ex = ex
                Return rval
            End Try


            Dim blockBlob As CloudBlockBlob = Nothing
            Try
                ' Destination is used exactly as given. Unlike the readers, no case-inverted
                ' spelling is tried.
                blockBlob = container.GetBlockBlobReference(Destination)
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                rval.Ex = ex
                Return rval
            End Try


            If IsNothing(blockBlob) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                Return rval
            End If

            Try
                ' Reads the blob's current metadata, so that SetMetadata below keeps the keys that
                ' oMetadata does not list. A missing blob fails here.
                blockBlob.FetchAttributes()
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                rval.Ex = ex
                Return rval
            End Try

            Dim strModified As String = String.Empty
            Try
                Dim res As AzureResult = Nothing
                ' Gets the time through a separate call that repeats the whole connection chain
                ' and looks the blob up again, with its own case fallback. That call returns the
                ' stored LastModified metadata when it parses and otherwise the service's
                ' last-modified time, so rewriting normally keeps the value recorded at upload.
                ' res receives that call's result code.
                strModified = Format(GetDocumentFileTime(Destination, AzureContainerName, AzureFunctions.FileTimeValue.LastWriteTime, res), "yyyyMMddHHmmss")
            Catch ex As Exception

            End Try
            Try
                Dim bChanged As Boolean = False
                If Not String.IsNullOrEmpty(strModified) Then
                    If blockBlob.Metadata.ContainsKey("LastModified") Then
                        blockBlob.Metadata("LastModified") = strModified
                    Else
                        blockBlob.Metadata.Add("LastModified", strModified)
                    End If
                    bChanged = True
                End If
                If oMetadata IsNot Nothing Then
                    For Each key As String In oMetadata.Keys
                        Dim value As String = String.Empty
                        Try
                            value = oMetadata.GetMetaData(key, String.Empty)
                        Catch ex As Exception

                        End Try
                        ' Same merge rules as the upload: a value that is blank after trimming
                        ' removes the key, and any other value adds or replaces it.
                        value = value.Trim
                        If Not String.IsNullOrEmpty(value) Then
                            If blockBlob.Metadata.ContainsKey(key) Then
                                blockBlob.Metadata(key) = value
                            Else
                                blockBlob.Metadata.Add(key, value)
                            End If
                        Else
                            If blockBlob.Metadata.ContainsKey(key) Then
                                blockBlob.Metadata.Remove(key)
                            End If
                        End If
                        bChanged = True
                    Next
                End If
                If bChanged Then
                    ' SetMetadata writes this reference's whole Metadata set as the blob's
                    ' metadata: the keys fetched above with the changes made here.
                    blockBlob.SetMetadata()
                End If

            Catch ex As Exception
                ' SetMetadata is a single request, so when it fails, for example on a key the
                ' service rejects, the blob keeps the metadata it had before.
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                rval.Ex = ex
            End Try

        Catch ex As Exception
            ' Catches whatever no step handles itself and reports it as Unhandled with the
            ' exception.
            rval.ErrorCode = AzureResult.AzureResultCode.Unhandled
            rval.Ex = ex
        End Try
        Return rval
    End Function

    ''' <summary>
    ''' Writes the downloaded buffer to FileName, creating the folder first. A folder that cannot
    ''' be made or a file that cannot be created throws to the callers, which report
    ''' BlockBlobRetrievalFileFailure.
    ''' </summary>
    Private Shared Sub SaveMemoryStream(ms As MemoryStream, FileName As String)
        ' A Nothing buffer writes nothing and leaves any existing file alone.
        If ms Is Nothing Then
            Return
        End If
        Try
            ' GetDirectoryName returns an empty string for a bare file name, which is written to
            ' the current folder.
            If Not String.IsNullOrEmpty(IO.Path.GetDirectoryName(FileName)) AndAlso Not System.IO.Directory.Exists(IO.Path.GetDirectoryName(FileName)) Then
                System.IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FileName))
            End If
        Catch ex As Exception
            ' Throw with no argument rethrows the same exception with its stack trace intact, so
            ' the caller stores the original IO error in Ex.
            Throw
        End Try
        Dim fs As FileStream = Nothing
        Try
            ' File.Create replaces the content of an existing file. If it throws, the error goes
            ' to the caller.
            fs = System.IO.File.Create(FileName)
        Catch ex As Exception
            Throw
        End Try
        If fs IsNot Nothing Then
            Try
                ' WriteTo copies the whole buffer whatever the stream's Position is. The stream
                ' left positioned at its end by DownloadToStream is therefore written in full.
                ms.WriteTo(fs)
            Catch ex As Exception

            End Try
            ' Errors from WriteTo, Flush, Close and Dispose are swallowed. Only the folder and
            ' file creation failures above reach the caller as exceptions.
            Try
                fs.Flush()
            Catch ex As Exception

            End Try
            Try
                fs.Close()
            Catch ex As Exception

            End Try
            Try
                fs.Dispose()
            Catch ex As Exception

            End Try
            fs = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Selects which blob time GetDocumentFileTime returns.
    ''' </summary>
    Public Enum FileTimeValue
        ''' <summary>
        ''' The creation time the service reports in the blob's properties.
        ''' </summary>
        CreationTime
        ''' <summary>
        ''' The LastModified metadata written by the upload and metadata methods, falling back to
        ''' the service's last-modified time.
        ''' </summary>
        LastWriteTime
    End Enum


    ''' <summary>
    ''' Returns the chosen time and, on every path, passes an AzureResult out through oAzureResult.
    ''' That result is Ok together with the time, or a failure code together with Date.MinValue. It
    ''' uses the same setup chain and case-inverted lookup as the download methods, and
    ''' UpdateDocumentMetadataToAzure calls it to recover the stored file time.
    ''' </summary>
    Public Shared Function GetDocumentFileTime(AzureFileName As String, AzureContainerName As String, nValue As FileTimeValue, ByRef oAzureResult As AzureResult) As Date
        ' A new local result. Assigning it to oAzureResult replaces the caller's reference, so any
        ' object the caller passed in is not changed.
        Dim rval As New AzureResult
        Dim FileTime As Date = Date.MinValue
        Try
            'Parse the connection string and return a reference to the storage account.
            Dim storageConnectionString As String = String.Format(ConnectionStringFormat, AccountName, AccountKey)
            Dim storageAccount As CloudStorageAccount = Nothing
            Dim Retries As Integer = 3
            While Retries > 0
                Try
                    storageAccount = CloudStorageAccount.Parse(storageConnectionString)
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    rval.Ex = ex
                    oAzureResult = rval
                    Return Date.MinValue
                End Try
            End While

            If IsNothing(storageAccount) Then
                rval.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                oAzureResult = rval
                Return Date.MinValue
            End If

            'Create the blob client.
            Dim blobClient As CloudBlobClient = Nothing

            Retries = 3
            While Retries > 0
                Try
                    blobClient = storageAccount.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    rval.Ex = ex
                    oAzureResult = rval
                    Return Date.MinValue
                End Try
            End While

            If IsNothing(blobClient) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                oAzureResult = rval
                Return Date.MinValue
            End If

            'Retrieve reference to a previously created container.
            Dim container As CloudBlobContainer = Nothing
            Retries = 3
            While Retries > 0
                Try
                    container = blobClient.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    rval.Ex = ex
                    oAzureResult = rval
                    Return Date.MinValue
                End Try
            End While

            If IsNothing(container) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                oAzureResult = rval
                Return Date.MinValue
            End If
            Try
                If Not CloudBlobContainerExists(container) Then
                    rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    oAzureResult = rval
                    Return Date.MinValue
                End If
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                rval.Ex = ex
                oAzureResult = rval
                Return Date.MinValue
            End Try


            Dim blockBlob As CloudBlockBlob = Nothing
            Try
                blockBlob = container.GetBlockBlobReference(AzureFileName)
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                rval.Ex = ex
                oAzureResult = rval
                Return Date.MinValue
            End Try

            If IsNothing(blockBlob) Then
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                oAzureResult = rval
                Return Date.MinValue
            End If

            Try
                ' Same fallback as the downloads. When the alternate spelling is found, the time
                ' returned belongs to that blob.
                If Not blockBlobExists(blockBlob) Then
                    Try
                        Dim extension As String = System.IO.Path.GetExtension(AzureFileName)
                        Dim alt_filename As String = String.Empty
                        If extension = extension.ToLower() Then
                            alt_filename = AzureFileName.Substring(0, AzureFileName.Length - extension.Length) & extension.ToUpper()
                            Try
                                blockBlob = container.GetBlockBlobReference(alt_filename)
                            Catch ex As Exception
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                rval.Ex = ex
                                oAzureResult = rval
                                Return Date.MinValue
                            End Try
                            If Not blockBlobExists(blockBlob) Then
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                                oAzureResult = rval
                                Return Date.MinValue
                            End If
                        ElseIf extension = extension.ToUpper() Then
                            alt_filename = AzureFileName.Substring(0, AzureFileName.Length - extension.Length) & extension.ToLower()
                            Try
                                blockBlob = container.GetBlockBlobReference(alt_filename)
                            Catch ex As Exception
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                                rval.Ex = ex
                                oAzureResult = rval
                                Return Date.MinValue
                            End Try
                            If Not blockBlobExists(blockBlob) Then
                                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                                oAzureResult = rval
                                Return Date.MinValue
                            End If
                        Else
                            rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                            oAzureResult = rval
                            Return Date.MinValue
                        End If
                    Catch ex As Exception
                        rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                        oAzureResult = rval
                        Return Date.MinValue
                    End Try
                End If
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobExistenceFailure
                rval.Ex = ex
                oAzureResult = rval
                Return Date.MinValue
            End Try

            Try
                ' There is no Case Else. An nValue outside the two members leaves FileTime at
                ' Date.MinValue, and the result is still Ok.
                Select Case nValue
                    Case FileTimeValue.CreationTime
                        ' If Created holds no value, .Value throws, and the outer handler returns
                        ' Date.MinValue with BlockBlobFailure.
                        FileTime = blockBlob.Properties.Created.Value.DateTime
                    Case FileTimeValue.LastWriteTime
                        Try
                            Dim strLastModified As String = String.Empty
                            Try
                                ' Reads the metadata key from the reference's Metadata. This key
                                ' is separate from the service's Properties.LastModified, which is
                                ' used only as a fallback below.
                                If blockBlob.Metadata.ContainsKey("LastModified") Then
                                    strLastModified = blockBlob.Metadata("LastModified")
                                End If
                            Catch
                            End Try

                            If Not String.IsNullOrEmpty(strLastModified) Then
                                Try
                                    If String.IsNullOrEmpty(strLastModified) Then
                                        FileTime = blockBlob.Properties.LastModified.Value.DateTime
                                    Else
                                        ' Parses only the exact 14-digit year-first pattern with
                                        ' the invariant culture. A value such as abc, or one with
                                        ' separators, fails, and the service time is used instead.
                                        ' The parsed value carries no time zone, matching the
                                        ' local write time it was formatted from at upload.
                                        If Not Date.TryParseExact(strLastModified, "yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, FileTime) Then
                                            FileTime = blockBlob.Properties.LastModified.Value.DateTime
                                        Else
                                            ' A parsed value equal to Date.MinValue is treated as
                                            ' no value, and the service time replaces it.
                                            If Date.Compare(FileTime, Date.MinValue) = 0 Then
                                                FileTime = blockBlob.Properties.LastModified.Value.DateTime
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    FileTime = blockBlob.Properties.LastModified.Value.DateTime
                                End Try
                            Else
                                ' With no metadata value, the service time is used. If that has no
                                ' value either, the exception is swallowed and FileTime stays
                                ' Date.MinValue while the result is still Ok, so callers must
                                ' check for Date.MinValue as well as the code.
                                Try
                                    FileTime = blockBlob.Properties.LastModified.Value.DateTime
                                Catch
                                End Try
                            End If
                        Catch ex As Exception
                            ' Exceptions raised by this fallback reach the outer Catch and are
                            ' reported as BlockBlobFailure with Date.MinValue.
                            FileTime = blockBlob.Properties.LastModified.Value.DateTime
                        End Try
                End Select
            Catch ex As Exception
                rval.ErrorCode = AzureResult.AzureResultCode.BlockBlobFailure
                rval.Ex = ex
                oAzureResult = rval
                Return Date.MinValue
            End Try
        Catch ex As Exception
            rval.ErrorCode = AzureResult.AzureResultCode.Unhandled
            rval.Ex = ex
            oAzureResult = rval
            Return Date.MinValue
        End Try
        ' Ok is set explicitly only here. The other public methods leave a successful result with
        ' AzureResult's initial code.
        rval.ErrorCode = AzureResult.AzureResultCode.Ok
        rval.Ex = Nothing
        oAzureResult = rval

        Return FileTime
    End Function

    ''' <summary>
    ''' Reports through the result code alone. The result is untouched when the container exists,
    ''' and holds BlobContainerExistenceFailure when it is missing or when the existence request
    ''' itself failed, because the helper turns errors into False. No blob is looked at and nothing
    ''' is created.
    ''' </summary>
    Public Shared Function ContainerExistsInAzure(AzureContainerName As String) As AzureResult
        Dim res As New AzureResult
        Try
            'Parse the connection string and return a reference to the storage account.
            Dim storageConnectionString As String = String.Format(ConnectionStringFormat, AccountName, AccountKey)
            Dim storageAccount As CloudStorageAccount = Nothing
            Dim Retries As Integer = 3
            While Retries > 0
                Try
                    storageAccount = CloudStorageAccount.Parse(storageConnectionString)
                    Exit While
                Catch ex As Exception
                    res.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    res.Ex = ex
                    Return res
                End Try
            End While
            If IsNothing(storageAccount) Then
                res.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return res
            End If
            'Create the blob client.
            Dim blobClient As CloudBlobClient = Nothing
            Retries = 3
            While Retries > 0
                Try
                    blobClient = storageAccount.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    res.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    res.Ex = ex
                    Return res
                End Try
            End While
            If IsNothing(blobClient) Then
                res.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return res
            End If
            'Retrieve reference to a previously created container.
            Dim container As CloudBlobContainer = Nothing
            Retries = 3
            While Retries > 0
                Try
                    container = blobClient.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    res.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    res.Ex = ex
                    Return res
                End Try
            End While
            If IsNothing(container) Then
                res.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return res
            End If
            Try
                ' Ex stays empty for both a missing container and a failed request, since the
                ' helper keeps no exception.
                If Not CloudBlobContainerExists(container) Then
                    res.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    Return res
                End If
            Catch ex As Exception
                res.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                res.Ex = ex
                Return res
            End Try
        Catch ex As Exception
            res.ErrorCode = AzureResult.AzureResultCode.Unhandled
            res.Ex = ex
        End Try
        Return res
    End Function


    ''' <summary>
    ''' Makes sure a container exists, creating it when the check reports it missing. The result is
    ''' untouched both when the container already existed and when the create succeeded, so the
    ''' caller cannot tell which of the two happened.
    ''' </summary>
    Public Shared Function GetOrCreateAzureContainer(AzureContainerName As String) As AzureResult
        Dim res As New AzureResult
        Try
            'Parse the connection string and return a reference to the storage account.
            Dim storageConnectionString As String = String.Format(ConnectionStringFormat, AccountName, AccountKey)
            Dim storageAccount As CloudStorageAccount = Nothing
            Dim Retries As Integer = 3
            While Retries > 0
                Try
                    storageAccount = CloudStorageAccount.Parse(storageConnectionString)
                    Exit While
                Catch ex As Exception
                    res.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                    res.Ex = ex
                    Return res
                End Try
            End While
            If IsNothing(storageAccount) Then
                res.ErrorCode = AzureResult.AzureResultCode.AccountCreationFailure
                Return res
            End If
            'Create the blob client.
            Dim blobClient As CloudBlobClient = Nothing
            Retries = 3
            While Retries > 0
                Try
                    blobClient = storageAccount.CreateCloudBlobClient()
                    Exit While
                Catch ex As Exception
                    res.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                    res.Ex = ex
                    Return res
                End Try
            End While
            If IsNothing(blobClient) Then
                res.ErrorCode = AzureResult.AzureResultCode.BlobClientCreationFailure
                Return res
            End If
            'Retrieve reference to a previously created container.
            Dim container As CloudBlobContainer = Nothing
            Retries = 3
            While Retries > 0
                Try
                    container = blobClient.GetContainerReference(AzureContainerName)
                    Exit While
                Catch ex As Exception
                    res.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                    res.Ex = ex
                    Return res
                End Try
            End While
            If IsNothing(container) Then
                res.ErrorCode = AzureResult.AzureResultCode.BlobContainerReferenceFailure
                Return res
            End If
            Try
                If Not CloudBlobContainerExists(container) Then
                    Try
                        ' Create, unlike CreateIfNotExists, throws when the container already
                        ' exists. A container made by another caller between the check and this
                        ' call is therefore reported as BlobContainerExistenceFailure, as is any
                        ' other create failure, and the exception is not kept.
                        container.Create()
                    Catch ex As Exception
                        res.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                    End Try
                    ' Returns right after the attempt whether or not Create succeeded, so only the
                    ' code tells the two apart.
                    Return res
                End If
            Catch ex As Exception
                res.ErrorCode = AzureResult.AzureResultCode.BlobContainerExistenceFailure
                res.Ex = ex
                Return res
            End Try
        Catch ex As Exception
            res.ErrorCode = AzureResult.AzureResultCode.Unhandled
            res.Ex = ex
        End Try
        Return res
    End Function


End Class
