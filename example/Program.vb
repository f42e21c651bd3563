''' <summary>
''' The library's round trip against the local Azurite: KHAzureFunctionsExample.exe FILE FOLDER
''' uploads FILE, checks it, reads its time and downloads it into FOLDER.
''' </summary>
Module Program

    ''' <summary>
    ''' Main expects args(0) to be the path of the file to upload and args(1) to be the folder to
    ''' download into. It checks neither one, so a missing argument throws when it is first read.
    ''' </summary>
    Sub Main(args As String())
        ' The three shared settings are set before any AzureFunctions call. The format string puts
        ' AccountName at {0}, both in the account field and in the endpoint path, and puts
        ' AccountKey at {1}.
        AzureFunctions.AccountName = "devstoreaccount1"
        AzureFunctions.AccountKey = "Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw=="
        AzureFunctions.ConnectionStringFormat = "DefaultEndpointsProtocol=http;AccountName={0};AccountKey={1};BlobEndpoint=http://127.0.0.1:10000/{0}"

        ' The blob takes the file's name without its folder, and the download reuses that name.
        Dim sFileName As String = IO.Path.GetFileName(args(0))
        Dim sContainer As String = "example"
        ' Each call returns an AzureResult, and only its ErrorCode is printed. A failure does not
        ' stop the later steps.
        Console.WriteLine("GetOrCreateAzureContainer: " & AzureFunctions.GetOrCreateAzureContainer(sContainer).ErrorCode.ToString)

        Dim oMetaData As New AzureMetaData
        oMetaData.SetMetaData("Source", "example")
        Console.WriteLine("UploadDocumentToAzure: " & AzureFunctions.UploadDocumentToAzure(args(0), sFileName, sContainer, oMetaData).ErrorCode.ToString)
        Console.WriteLine("DocumentExistsInAzure: " & AzureFunctions.DocumentExistsInAzure(sFileName, sContainer).ErrorCode.ToString)

        Dim oResult As AzureResult = Nothing
        ' GetDocumentFileTime fills oResult through its last argument. If the blob is missing, the
        ' date it returns is Date.MinValue.
        Dim dTime As Date = AzureFunctions.GetDocumentFileTime(sFileName, sContainer, AzureFunctions.FileTimeValue.LastWriteTime, oResult)
        Console.WriteLine("GetDocumentFileTime: " & oResult.ErrorCode.ToString & " " & dTime.ToString("yyyy-MM-dd HH:mm:ss"))
        ' The arguments are the blob name, the container, the target folder and the local file
        ' name.
        Console.WriteLine("DownloadDocumentFromAzure: " & AzureFunctions.DownloadDocumentFromAzure(sFileName, sContainer, args(1), sFileName).ErrorCode.ToString)
    End Sub

End Module
