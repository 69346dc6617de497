' Typed shape of a JSON error body: an "error" object with an integer code and a message.
Imports Newtonsoft.Json

Class ErrorResponse
    <JsonProperty("error")>
    Public Property [Error] As ErrorDetail
End Class

Class ErrorDetail
    <JsonProperty("code")>
    Public Property Code As Integer

    <JsonProperty("message")>
    Public Property Message As String
End Class
