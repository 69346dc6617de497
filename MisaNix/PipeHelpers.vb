' Builds a JSON-RPC 2.0 error reply from an anonymous object, serialising the id exactly as
' passed, with code and message nested under error.
Imports Newtonsoft.Json

Friend Class PipeHelpers
    Friend Shared Function CreateErrorResponse(requestId As Object, errorCode As Integer, message As String) As String
        Dim errorResponse = New With {
            .jsonrpc = "2.0",
            .id = requestId,
            .[error] = New With {
                .code = errorCode,
                .message = message
            }
        }

        Return JsonConvert.SerializeObject(errorResponse)
    End Function

End Class
