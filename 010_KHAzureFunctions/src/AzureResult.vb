''' <summary>
''' The outcome of an AzureFunctions call: ErrorCode stays at its default (Ok, also named
''' Success) unless a step fails, and Ex holds the exception of the failing step where there is one.
''' </summary>
Public Class AzureResult

    Public Enum AzureResultCode
        Ok = 0
        Success = 0
        AccountCreationFailure
        BlobClientCreationFailure
        BlobContainerReferenceFailure
        BlobContainerExistenceFailure
        BlockBlobFailure
        BlockBlobExistenceFailure
        BlockBlobRetrievalFileFailure
        BlockBlobRetrievalStreamFailure
        BlockBlobRetrievalStreamIsEmptyFailure
        SourceFileFailure
        Unhandled
    End Enum

    Public Property ErrorCode As AzureResultCode = AzureResultCode.Ok
    Public Property Ex As Exception

End Class
