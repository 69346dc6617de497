Imports System.Collections.Generic
Imports Newtonsoft.Json

''' <summary>
''' Envelope for a JSON-RPC 2.0 reply. Id stays a raw token, so a numeric or string request id is
''' written back with the same JSON type, and Result is serialized from whatever object is assigned
''' to it.
''' </summary>
Class JsonRpcResponse
    <JsonProperty("jsonrpc")>
    Public Property JsonRpc As String = "2.0"

    <JsonProperty("id")>
    Public Property Id As Newtonsoft.Json.Linq.JToken

    <JsonProperty("result")>
    Public Property Result As Object
End Class

''' <summary>
''' Payload of a prompt listing, serialized as an object holding a "prompts" array.
''' </summary>
Class PromptsListResult
    <JsonProperty("prompts")>
    Public Property Prompts As PromptDefinition()
End Class

Class PromptGetResult
    <JsonProperty("messages")>
    Public Property Messages As PromptMessage()
End Class

Class PromptMessage
    <JsonProperty("role")>
    Public Property Role As String

    <JsonProperty("content")>
    Public Property Content As MessageContent
End Class

''' <summary>
''' Type defaults to "text", so content built with only Text set still serializes as a text part.
''' </summary>
Class MessageContent
    <JsonProperty("type")>
    Public Property Type As String = "text"

    <JsonProperty("text")>
    Public Property Text As String
End Class

Class PromptDefinition
    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("description")>
    Public Property Description As String

    <JsonProperty("arguments")>
    Public Property Arguments As PromptArgument()

    ''' <summary>
    ''' Kept out of the JSON. It maps argument names to supplied values and builds the messages
    ''' returned when this prompt is requested.
    ''' </summary>
    <JsonIgnore>
    Public Property ResponseGenerator As Func(Of Dictionary(Of String, String), PromptMessage())
End Class

Class PromptArgument
    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("description")>
    Public Property Description As String

    <JsonProperty("required")>
    Public Property Required As Boolean
End Class
