' The tests share AzureFunctions' shared settings, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the library at the local Azurite started by the README's test command, and makes the
''' names and files that each test uses for itself.
''' </summary>
Public Module Local

    Public Const DevAccountName As String = "devstoreaccount1"
    Public Const DevAccountKey As String = "Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw=="
    Public Const LocalFormat As String = "DefaultEndpointsProtocol=http;AccountName={0};AccountKey={1};BlobEndpoint=http://127.0.0.1:10000/{0}"

    Public Sub UseLocalServer()
        AzureFunctions.AccountName = DevAccountName
        AzureFunctions.AccountKey = DevAccountKey
        AzureFunctions.ConnectionStringFormat = LocalFormat
    End Sub

    ''' <summary>A container name new for the run.</summary>
    Public Function NewContainerName() As String
        Return "t-" & Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>A file holding Content in a new temporary folder.</summary>
    Public Function NewFile(FileName As String, Content As Byte()) As String
        Dim sFolder As String = NewFolder()
        Dim sPath As String = IO.Path.Combine(sFolder, FileName)
        IO.File.WriteAllBytes(sPath, Content)
        Return sPath
    End Function

    Public Function NewFolder() As String
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ''' <summary>The blob as the server holds it, with its properties and metadata fetched through the storage client.</summary>
    Public Function ServerBlob(AzureFileName As String, AzureContainerName As String) As Blob.CloudBlockBlob
        Dim oAccount As CloudStorageAccount = CloudStorageAccount.Parse(String.Format(LocalFormat, DevAccountName, DevAccountKey))
        Dim oBlob As Blob.CloudBlockBlob = oAccount.CreateCloudBlobClient().GetContainerReference(AzureContainerName).GetBlockBlobReference(AzureFileName)
        oBlob.FetchAttributes()
        Return oBlob
    End Function

End Module
