''' <summary>
''' Tests UploadDocumentToAzure on the local server. The cases cover stored content, the source
''' write time kept as LastModified metadata, dropping blank values, creating a missing container
''' with no anonymous read, a refused metadata key, an upload with no metadata, and a missing source
''' file. Each test uses a fresh container name.
''' </summary>
Public Class UploadTests

    Public Sub New()
        UseLocalServer()
    End Sub

    <Fact>
    Public Sub UploadWithMetaDataStoresContentTimeAndNonBlankKeys()
        Dim sContainer As String = NewContainerName()
        Dim sPath As String = NewFile("notes.txt", Text.Encoding.ASCII.GetBytes("some notes"))
        IO.File.SetLastWriteTime(sPath, New Date(2020, 1, 2, 3, 4, 5))
        Dim oMetaData As New AzureMetaData
        oMetaData.SetMetaData("Author", "kim")
        ' A whitespace-only value is treated as blank and is not stored.
        oMetaData.SetMetaData("Note", "   ")

        Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.UploadDocumentToAzure(sPath, "notes.txt", sContainer, oMetaData).ErrorCode)

        ' The upload created the missing container.
        Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.ContainerExistsInAzure(sContainer).ErrorCode)
        Dim oBlob As Blob.CloudBlockBlob = ServerBlob("notes.txt", sContainer)
        Assert.Equal("some notes", oBlob.DownloadText())
        Assert.Equal("kim", oBlob.Metadata("Author"))
        ' The write time 2020-01-02 03:04:05 becomes the metadata value 20200102030405
        ' (yyyyMMddHHmmss).
        Assert.Equal("20200102030405", oBlob.Metadata("LastModified"))
        Assert.False(oBlob.Metadata.ContainsKey("Note"))
        ' The container it created gives no anonymous read.
        Assert.Equal(Blob.BlobContainerPublicAccessType.Off, oBlob.Container.GetPermissions().PublicAccess)
    End Sub

    <Fact>
    Public Sub UploadWithAKeyTheServiceRefusesReportsBlockBlobFailure()
        Dim sContainer As String = NewContainerName()
        Dim oMetaData As New AzureMetaData
        oMetaData.SetMetaData("bad key", "x")
        ' The service refuses the space in the key, and this is reported as BlockBlobFailure even
        ' on a newly created container.
        Assert.Equal(AzureResult.AzureResultCode.BlockBlobFailure, AzureFunctions.UploadDocumentToAzure(NewFile("bad.txt", {1}), "bad.txt", sContainer, oMetaData).ErrorCode)
    End Sub

    <Fact>
    Public Sub UploadWithoutMetaDataStoresOnlyLastModified()
        Dim sContainer As String = NewContainerName()
        Dim sPath As String = NewFile("plain.txt", Text.Encoding.ASCII.GetBytes("plain"))

        Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.UploadDocumentToAzure(sPath, "plain.txt", sContainer).ErrorCode)

        Dim oBlob As Blob.CloudBlockBlob = ServerBlob("plain.txt", sContainer)
        Assert.Equal("plain", oBlob.DownloadText())
        ' With no metadata passed, the blob carries exactly one key, LastModified.
        Assert.Equal({"LastModified"}, oBlob.Metadata.Keys.ToArray())
    End Sub

    <Fact>
    Public Sub UploadOfMissingSourceGivesSourceFileFailure()
        Dim sPath As String = IO.Path.Combine(NewFolder(), "missing.txt")
        ' A source path that does not exist gives SourceFileFailure.
        Assert.Equal(AzureResult.AzureResultCode.SourceFileFailure, AzureFunctions.UploadDocumentToAzure(sPath, "missing.txt", NewContainerName()).ErrorCode)
    End Sub

End Class
