''' <summary>
''' Tests DownloadDocumentFromAzure against the local server. The cases are byte-exact content with
''' the blob's time, an empty folder argument meaning the current directory, write failures, an
''' empty blob, a blob over ten million bytes, and a missing blob. Each test uploads into a fresh
''' container and downloads into a new temporary folder.
''' </summary>
Public Class DownloadTests

    Public Sub New()
        UseLocalServer()
    End Sub

    <Fact>
    Public Sub DownloadWritesTheBlobsBytesAndTime()
        Dim sContainer As String = NewContainerName()
        Dim bytes As Byte() = {0, 1, 2, 250, 255}
        AzureFunctions.UploadDocumentToAzure(NewFile("data.bin", bytes), "data.bin", sContainer)
        Dim sFolder As String = NewFolder()

        Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.DownloadDocumentFromAzure("data.bin", sContainer, sFolder, "copy.bin").ErrorCode)

        Dim sCopy As String = IO.Path.Combine(sFolder, "copy.bin")
        Assert.Equal(bytes, IO.File.ReadAllBytes(sCopy))
        ' The copy's last write time must equal the DateTime part of the blob's server
        ' LastModified value, not the time the file was written.
        Assert.Equal(ServerBlob("data.bin", sContainer).Properties.LastModified.Value.DateTime, IO.File.GetLastWriteTime(sCopy))
    End Sub

    <Fact>
    Public Sub DownloadToABareFileNameWritesIntoTheCurrentFolder()
        Dim sContainer As String = NewContainerName()
        AzureFunctions.UploadDocumentToAzure(NewFile("data.bin", {1, 2}), "data.bin", sContainer)
        ' The current directory belongs to the whole process, so it is saved here and restored in
        ' Finally. Local.vb turns off parallel tests, so no other test sees the change.
        Dim sCurrent As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = NewFolder()
        Try
            ' String.Empty as the folder makes the file land relative to the current directory.
            Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.DownloadDocumentFromAzure("data.bin", sContainer, String.Empty, "copy.bin").ErrorCode)
            Assert.Equal(New Byte() {1, 2}, IO.File.ReadAllBytes("copy.bin"))
        Finally
            Environment.CurrentDirectory = sCurrent
        End Try
    End Sub

    <Fact>
    Public Sub DownloadThatCannotWriteTheFileGivesFileFailure()
        Dim sContainer As String = NewContainerName()
        AzureFunctions.UploadDocumentToAzure(NewFile("data.bin", {1, 2}), "data.bin", sContainer)
        Dim sFile As String = NewFile("file.txt", {1})

        ' A folder under a file cannot be made.
        Assert.Equal(AzureResult.AzureResultCode.BlockBlobRetrievalFileFailure, AzureFunctions.DownloadDocumentFromAzure("data.bin", sContainer, IO.Path.Combine(sFile, "sub"), "copy.bin").ErrorCode)
        ' A file held open without sharing cannot be replaced.
        Using oLock As IO.FileStream = IO.File.Open(sFile, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            ' The target is the locked file itself, the same name in the same folder.
            Assert.Equal(AzureResult.AzureResultCode.BlockBlobRetrievalFileFailure, AzureFunctions.DownloadDocumentFromAzure("data.bin", sContainer, IO.Path.GetDirectoryName(sFile), "file.txt").ErrorCode)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyBlobGivesIsEmptyFailureAndNoFile()
        Dim sContainer As String = NewContainerName()
        AzureFunctions.UploadDocumentToAzure(NewFile("empty.txt", {}), "empty.txt", sContainer)
        Dim sFolder As String = NewFolder()

        ' An empty blob gives its own code, and not even an empty file is left behind.
        Assert.Equal(AzureResult.AzureResultCode.BlockBlobRetrievalStreamIsEmptyFailure, AzureFunctions.DownloadDocumentFromAzure("empty.txt", sContainer, sFolder, "empty.txt").ErrorCode)
        Assert.False(IO.File.Exists(IO.Path.Combine(sFolder, "empty.txt")))
    End Sub

    <Fact>
    Public Sub BlobOverTenMillionBytesArrivesWhole()
        Dim sContainer As String = NewContainerName()
        ' VB array bounds are inclusive, so this array holds 10,000,001 bytes. The fixed seed 7
        ' makes the data the same on every run.
        Dim bytes(10000000) As Byte
        Dim oRandom As New Random(7)
        oRandom.NextBytes(bytes)
        AzureFunctions.UploadDocumentToAzure(NewFile("large.bin", bytes), "large.bin", sContainer)
        Dim sFolder As String = NewFolder()

        Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.DownloadDocumentFromAzure("large.bin", sContainer, sFolder, "large.bin").ErrorCode)
        Assert.Equal(bytes, IO.File.ReadAllBytes(IO.Path.Combine(sFolder, "large.bin")))
    End Sub

    <Fact>
    Public Sub MissingBlobGivesBlockBlobExistenceFailure()
        Dim sContainer As String = NewContainerName()
        AzureFunctions.GetOrCreateAzureContainer(sContainer)
        ' The container exists here, so the missing blob gives the blob-level code rather than the
        ' container code.
        Assert.Equal(AzureResult.AzureResultCode.BlockBlobExistenceFailure, AzureFunctions.DownloadDocumentFromAzure("missing.txt", sContainer, NewFolder(), "missing.txt").ErrorCode)
    End Sub

End Class
