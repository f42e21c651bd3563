''' <summary>
''' Tests existence checks and deletes of blobs on the local server. Each test uses a new container
''' name, so tests never see each other's blobs. The constructor restores the shared connection
''' settings because another test may have changed them. Uploads go through UploadDocumentToAzure,
''' which creates the missing container first.
''' </summary>
Public Class DocumentTests

    Public Sub New()
        UseLocalServer()
    End Sub

    <Fact>
    Public Sub ExistsFindsTheNameOrItsFlippedExtensionCaseOnly()
        Dim sContainer As String = NewContainerName()
        AzureFunctions.UploadDocumentToAzure(NewFile("report.DOCX", {1}), "report.DOCX", sContainer)

        Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.DocumentExistsInAzure("report.DOCX", sContainer).ErrorCode)
        Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.DocumentExistsInAzure("report.docx", sContainer).ErrorCode)
        ' The stored name is .DOCX. The lookup matches it as given and with the extension's case
        ' flipped (.docx), but the mixed .Docx matches neither.
        Assert.Equal(AzureResult.AzureResultCode.BlockBlobExistenceFailure, AzureFunctions.DocumentExistsInAzure("report.Docx", sContainer).ErrorCode)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheNameOrItsFlippedExtensionCase()
        Dim sContainer As String = NewContainerName()
        AzureFunctions.UploadDocumentToAzure(NewFile("a.txt", {1}), "a.txt", sContainer)
        AzureFunctions.UploadDocumentToAzure(NewFile("report.DOCX", {1}), "report.DOCX", sContainer)

        Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.DeleteAzureDocument("a.txt", sContainer).ErrorCode)
        Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.DeleteAzureDocument("report.docx", sContainer).ErrorCode)

        Assert.Equal(AzureResult.AzureResultCode.BlockBlobExistenceFailure, AzureFunctions.DocumentExistsInAzure("a.txt", sContainer).ErrorCode)
        Assert.Equal(AzureResult.AzureResultCode.BlockBlobExistenceFailure, AzureFunctions.DocumentExistsInAzure("report.DOCX", sContainer).ErrorCode)
    End Sub

    <Fact>
    Public Sub DeleteOfMissingBlobIsOkAndDeletesNothing()
        Dim sContainer As String = NewContainerName()
        AzureFunctions.UploadDocumentToAzure(NewFile("keep.txt", {1}), "keep.txt", sContainer)

        ' Deleting a name that is not there still reports Ok, and other blobs stay in place.
        Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.DeleteAzureDocument("missing.txt", sContainer).ErrorCode)
        Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.DocumentExistsInAzure("keep.txt", sContainer).ErrorCode)
    End Sub

    <Fact>
    Public Sub MissingContainerGivesBlobContainerExistenceFailure()
        Dim sContainer As String = NewContainerName()
        ' With no container at all, both calls report the container failure rather than a
        ' blob-level code.
        Assert.Equal(AzureResult.AzureResultCode.BlobContainerExistenceFailure, AzureFunctions.DocumentExistsInAzure("a.txt", sContainer).ErrorCode)
        Assert.Equal(AzureResult.AzureResultCode.BlobContainerExistenceFailure, AzureFunctions.DeleteAzureDocument("a.txt", sContainer).ErrorCode)
    End Sub

End Class
