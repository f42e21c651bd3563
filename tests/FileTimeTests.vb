''' <summary>
''' Tests GetDocumentFileTime. With LastWriteTime it returns the source file's write time carried by
''' the upload. With CreationTime it returns the blob's creation time on the server. A missing blob
''' gives Date.MinValue, and a key that is not Base64 fails before any container or blob check. The
''' result code is read from the oResult argument after each call.
''' </summary>
Public Class FileTimeTests

    Public Sub New()
        UseLocalServer()
    End Sub

    <Fact>
    Public Sub LastWriteTimeIsTheSourceFilesTime()
        Dim sContainer As String = NewContainerName()
        Dim sPath As String = NewFile("dated.txt", Text.Encoding.ASCII.GetBytes("dated"))
        IO.File.SetLastWriteTime(sPath, New Date(2020, 1, 2, 3, 4, 5))
        AzureFunctions.UploadDocumentToAzure(sPath, "dated.txt", sContainer)

        Dim oResult As AzureResult = Nothing
        Assert.Equal(New Date(2020, 1, 2, 3, 4, 5), AzureFunctions.GetDocumentFileTime("dated.txt", sContainer, AzureFunctions.FileTimeValue.LastWriteTime, oResult))
        Assert.Equal(AzureResult.AzureResultCode.Ok, oResult.ErrorCode)
    End Sub

    <Fact>
    Public Sub CreationTimeIsTheBlobsCreationTime()
        Dim sContainer As String = NewContainerName()
        AzureFunctions.UploadDocumentToAzure(NewFile("new.txt", Text.Encoding.ASCII.GetBytes("new")), "new.txt", sContainer)
        ' A later metadata update moves the blob's LastModified past its creation time.
        Threading.Thread.Sleep(1100)
        ' Nothing is passed as metadata only to touch the blob after the pause, so that its
        ' LastModified moves on.
        AzureFunctions.UpdateDocumentMetadataToAzure("new.txt", sContainer, Nothing)

        Dim oResult As AzureResult = Nothing
        Dim dTime As Date = AzureFunctions.GetDocumentFileTime("new.txt", sContainer, AzureFunctions.FileTimeValue.CreationTime, oResult)
        Assert.Equal(AzureResult.AzureResultCode.Ok, oResult.ErrorCode)
        Dim oBlob As Blob.CloudBlockBlob = ServerBlob("new.txt", sContainer)
        Assert.Equal(oBlob.Properties.Created.Value.DateTime, dTime)
        ' The strict less-than shows that CreationTime is not the blob's LastModified.
        Assert.True(dTime < oBlob.Properties.LastModified.Value.DateTime)
    End Sub

    <Fact>
    Public Sub MissingBlobGivesMinValueAndBlockBlobExistenceFailure()
        Dim sContainer As String = NewContainerName()
        AzureFunctions.GetOrCreateAzureContainer(sContainer)

        Dim oResult As AzureResult = Nothing
        ' The container exists but the blob does not, which gives Date.MinValue and the blob-level
        ' code.
        Assert.Equal(Date.MinValue, AzureFunctions.GetDocumentFileTime("missing.txt", sContainer, AzureFunctions.FileTimeValue.LastWriteTime, oResult))
        Assert.Equal(AzureResult.AzureResultCode.BlockBlobExistenceFailure, oResult.ErrorCode)
    End Sub

    <Fact>
    Public Sub KeyThatIsNotBase64GivesAccountCreationFailure()
        ' This key stays in the shared settings after the test. Every test class constructor calls
        ' UseLocalServer, which restores the key before the next test.
        AzureFunctions.AccountKey = "not a key"

        Dim oResult As AzureResult = Nothing
        ' The container was never created, yet the account failure is what gets reported, so the
        ' account is built before anything else is checked.
        Assert.Equal(Date.MinValue, AzureFunctions.GetDocumentFileTime("any.txt", NewContainerName(), AzureFunctions.FileTimeValue.LastWriteTime, oResult))
        Assert.Equal(AzureResult.AzureResultCode.AccountCreationFailure, oResult.ErrorCode)
    End Sub

End Class
