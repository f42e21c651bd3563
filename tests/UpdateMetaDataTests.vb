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
        AzureFunctions.UploadDocumentToAzure(sPath, "doc.txt", sContainer, oMetaData)

        oMetaData.SetMetaData("Author", "lee")
        oMetaData.SetMetaData("Note", " ")
        Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.UpdateDocumentMetadataToAzure("doc.txt", sContainer, oMetaData).ErrorCode)

        Dim oBlob As Blob.CloudBlockBlob = ServerBlob("doc.txt", sContainer)
        Assert.Equal("lee", oBlob.Metadata("Author"))
        Assert.Equal("20200102030405", oBlob.Metadata("LastModified"))
        Assert.False(oBlob.Metadata.ContainsKey("Note"))
        Assert.Equal("doc", oBlob.DownloadText())
    End Sub

End Class
