' Describes a callable tool for JSON output and builds one fluently. ToolBuilder creates a Tool
' with an empty object schema, and each Add call records a property and optionally marks it
' required. Build returns that same instance. Method is left out of the JSON and is invoked by
' Execute, while ToolProperty omits its optional fields when they are Nothing.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class Tool
    <JsonProperty("name")>
    Public Property Name As String
    <JsonProperty("description")>
    Public Property Description As String
    <JsonProperty("inputSchema")>
    Public Property InputSchema As ToolInputSchema
    <JsonIgnore()>
    Public Property Method As Func(Of JToken, String)

    ''' <summary>
    ''' Passes the arguments token through unchanged, and the delegate's string is the whole reply;
    ''' Method must be set before calling.
    ''' </summary>
    Public Function Execute(arguments As JToken) As String
        Return Method.Invoke(arguments)
    End Function


End Class

Public Class ToolBuilder
    Private _tool As Tool

    Public Sub New(name As String, description As String, method As Func(Of JToken, String))
        _tool = New Tool With {
            .Name = name,
            .Description = description,
            .InputSchema = New ToolInputSchema(),
            .Method = method
            }
    End Sub

    ''' <summary>
    ''' Properties is a dictionary, so adding the same parameter name twice throws. Returning Me
    ''' lets calls chain.
    ''' </summary>
    Public Function AddParameter(name As String, type As String, description As String, Optional isRequired As Boolean = False) As ToolBuilder
        _tool.InputSchema.Properties.Add(name, New ToolProperty With {
        .Type = type,
        .Description = description
    })

        If isRequired Then
            _tool.InputSchema.Required.Add(name)
        End If

        Return Me
    End Function

    Public Function AddEnumParameter(name As String, description As String, values As String(), Optional isRequired As Boolean = False) As ToolBuilder
        _tool.InputSchema.Properties.Add(name, New ToolProperty With {
        .Type = "string",
        .Description = description,
        .Enum = values
    })

        If isRequired Then
            _tool.InputSchema.Required.Add(name)
        End If

        Return Me
    End Function

    ''' <summary>
    ''' Returns the builder's own Tool, not a copy, so later Add calls also change a tool already
    ''' returned.
    ''' </summary>
    Public Function Build() As Tool
        Return _tool
    End Function
End Class

Public Class ToolInputSchema
    <JsonProperty("type")>
    Public Property Type As String = "object"
    <JsonProperty("properties")>
    Public Property Properties As New Dictionary(Of String, ToolProperty)
    <JsonProperty("required")>
    Public Property Required As New List(Of String)
End Class

Public Class ToolProperty
    <JsonProperty("type")>
    Public Property Type As String
    <JsonProperty("description")>
    Public Property Description As String
    <JsonProperty("enum", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property [Enum] As String()
    <JsonProperty("default", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property [Default] As Object
    <JsonProperty("minimum", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property Minimum As Integer?
    <JsonProperty("maximum", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property Maximum As Integer?
End Class
