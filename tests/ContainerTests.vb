''' <summary>
''' Checks that GetOrCreateAzureContainer creates a container that ContainerExistsInAzure first
''' reported as missing, using a fresh container name.
''' </summary>
Public Class ContainerTests

    Public Sub New()
        UseLocalServer()
    End Sub

    <Fact>
    Public Sub GetOrCreateMakesAMissingContainerExist()
        Dim sContainer As String = NewContainerName()
        Assert.Equal(AzureResult.AzureResultCode.BlobContainerExistenceFailure, AzureFunctions.ContainerExistsInAzure(sContainer).ErrorCode)
        Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.GetOrCreateAzureContainer(sContainer).ErrorCode)
        Assert.Equal(AzureResult.AzureResultCode.Ok, AzureFunctions.ContainerExistsInAzure(sContainer).ErrorCode)
    End Sub

End Class
