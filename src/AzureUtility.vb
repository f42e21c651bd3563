''' <summary>
''' Keeps string metadata in a dictionary that each member creates on first use, so ClearMetaData
''' can drop it to Nothing and later calls start from an empty collection. SetMetaData adds or
''' overwrites, RemoveMetaData ignores missing keys, and GetMetaData returns stored values
''' re-encoded through ASCII, or the caller's default when the key is absent.
''' </summary>
Public Class AzureMetaData

  Private moMetaDataCollection As Dictionary(Of String, String)

  Public Sub New()

  End Sub

  Public Sub SetMetaData(ByVal sKey As String, ByVal sValue As String)
    ' maybe should encode doesn't matter for in memory objects
    If moMetaDataCollection Is Nothing Then moMetaDataCollection = New Dictionary(Of String, String)

    If moMetaDataCollection.ContainsKey(sKey) Then
      moMetaDataCollection(sKey) = sValue
    Else
      moMetaDataCollection.Add(sKey, sValue)

    End If

  End Sub

  ''' <summary>
  ''' A missing key yields sDefaultValue, or String.Empty when the default is Nothing or empty; a
  ''' present key never falls back to the default, even when its stored value is empty.
  ''' </summary>
  Public Function GetMetaData(ByVal sKey As String, ByVal sDefaultValue As String) As String
    Dim sValue As String = String.Empty

    ' maybe should encode doesn't matter for in memory objects
    If moMetaDataCollection Is Nothing Then moMetaDataCollection = New Dictionary(Of String, String)

    If moMetaDataCollection.ContainsKey(sKey) Then
      sValue = moMetaDataCollection(sKey)
      Dim sASCIIValue As String = String.Empty

      ' convert it back to string encoding
      Try
        ' Round-trips the value through ASCII, so characters outside ASCII come back as '?', for
        ' example "café" returns "caf?".
        sASCIIValue = System.Text.Encoding.ASCII.GetString(
                      System.Text.Encoding.Convert(System.Text.Encoding.Unicode,
                                                   System.Text.Encoding.ASCII,
                                                   System.Text.Encoding.Unicode.GetBytes(sValue)))
      Catch
      End Try

      Return sASCIIValue

    Else

      If String.IsNullOrEmpty(sDefaultValue) Then
        Return String.Empty
      Else
        Return sDefaultValue
      End If

    End If

  End Function

  Public Sub RemoveMetaData(ByVal sKey As String)
    If moMetaDataCollection Is Nothing Then moMetaDataCollection = New Dictionary(Of String, String)
    If moMetaDataCollection.ContainsKey(sKey) Then moMetaDataCollection.Remove(sKey)
  End Sub

  Public Sub ClearMetaData()
    moMetaDataCollection = Nothing
  End Sub

  Public ReadOnly Property Keys As List(Of String)
    Get
      If moMetaDataCollection Is Nothing Then moMetaDataCollection = New Dictionary(Of String, String)
      ' Returns a new list copied from the keys, so callers can change it without affecting the
      ' collection.
      Return moMetaDataCollection.Keys.ToList
    End Get
  End Property

End Class ' AzureMetaData

Public Class AzureResult

  Public Enum AzureResultCode
    Ok
    AccountCreationFailure
    BlobClientCreationFailure
    BlobContainerReferenceFailure
    BlobContainerExistenceFailure
    BlockBlobFailure
    BlockBlobExistenceFailure
    BlockBlobRetrievalFailure
    BlockBlobRetrievalStreamFailure
    BlockBlobRetrievalStreamIsEmptyFailure
    BlockBlobRetrievalFileFailure
    SourceFileFailure
    BlockBlobUploadFileFailure
    Unhandled
  End Enum

  ''' <summary>
  ''' A fresh instance reports Ok with no exception until a failure is recorded.
  ''' </summary>
  Public Property ErrorCode As AzureResultCode = AzureResultCode.Ok
  Public Property Ex As Exception = Nothing

End Class ' AzureResult
