''' <summary>
''' Tests UpdateDocumentMetadataToAzure on the local server. A key with a new value is rewritten, a
''' blank key is removed, and a key the update leaves out stays on the blob. The LastModified
''' metadata and the content are left as they were. The failure cases are a missing blob and a key
''' the service refuses.
''' </summary>
Public Class UpdateMetaDataTests

    Public Sub New()
        UseLocalServer()
    End Sub

    <Fact>
    Public Sub UpdateRewritesKeysRemovesBlankOnesAndKeepsLastModified()
        Dim sContainer As String = NewContainerName()
        Dim sPath As String = NewFile("doc.txt", Text.Encoding.ASCII.GetBytes("doc"))
        IO.File.SetLastWriteTime(sPath, New Date(2020, 1, 2, 3, 4, 5))
        Dim oMetaData As New AzureMetaData
        oMetaData.SetMetaData("Author", "kim")
        oMetaData.SetMetaData("Note", "draft")
        oMetaData.SetMetaData("Project", "alpha")
        AzureFunctions.UploadDocumentToAzure(sPath, "doc.txt", sContainer, oMetaData)

        oMetaData.SetMetaData("Author", "lee")
        ' A value of a single space counts as blank, so the update removes Note from the blob.
        oMetaData.SetMetaData("Note", " ")
        oMetaData.RemoveMetaData("Project")
        Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.UpdateDocumentMetadataToAzure("doc.txt", sContainer, oMetaData).ErrorCode)

        Dim oBlob As Blob.CloudBlockBlob = ServerBlob("doc.txt", sContainer)
        Assert.Equal("lee", oBlob.Metadata("Author"))
        ' The source time 2020-01-02 03:04:05 is kept in the form yyyyMMddHHmmss, giving
        ' 20200102030405.
        Assert.Equal("20200102030405", oBlob.Metadata("LastModified"))
        Assert.False(oBlob.Metadata.ContainsKey("Note"))
        ' A key that the update does not list stays on the blob.
        Assert.Equal("alpha", oBlob.Metadata("Project"))
        Assert.Equal("doc", oBlob.DownloadText())
    End Sub

    <Fact>
    Public Sub UpdateOfMissingBlobOrWithARefusedKeyReportsFailure()
        Dim sContainer As String = NewContainerName()
        Dim oMetaData As New AzureMetaData
        oMetaData.SetMetaData("Author", "kim")
        ' The container did not exist, yet the code is the blob-level one because the update
        ' created the container first.
        Assert.Equal(AzureResult.AzureResultCode.BlockBlobExistenceFailure, AzureFunctions.UpdateDocumentMetadataToAzure("missing.txt", sContainer, oMetaData).ErrorCode)
        ' The container that the update created gives no anonymous read.
        Dim oAccount As CloudStorageAccount = CloudStorageAccount.Parse(String.Format(LocalFormat, DevAccountName, DevAccountKey))
        Assert.Equal(Blob.BlobContainerPublicAccessType.Off, oAccount.CreateCloudBlobClient().GetContainerReference(sContainer).GetPermissions().PublicAccess)

        AzureFunctions.UploadDocumentToAzure(NewFile("doc.txt", {1}), "doc.txt", sContainer)
        ' The space makes "bad key" a metadata name the service refuses. The list still holds
        ' Author as well.
        oMetaData.SetMetaData("bad key", "x")
        Assert.Equal(AzureResult.AzureResultCode.BlockBlobFailure, AzureFunctions.UpdateDocumentMetadataToAzure("doc.txt", sContainer, oMetaData).ErrorCode)
    End Sub

End Class
