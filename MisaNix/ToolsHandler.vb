' Serialises a Tools list as an object with a tools array and runs a single tool, turning failures
' into JSON error text instead of exceptions.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Friend Class ToolsHandler
    Friend Shared Function GetToolsList(pTools As Tools) As String

        Try

            Return JsonConvert.SerializeObject(New With {
                        .tools = pTools
                        })
        Catch ex As Exception
            Return JsonConvert.SerializeObject(New ErrorResponse With {
                .[Error] = New ErrorDetail With {
                    .Code = -32603,
                    .Message = "Error getting tools: " & ex.Message
                }
            })
        End Try
    End Function


    ''' <summary>
    ''' A Nothing tool is the only case that throws. The arguments token, possibly Nothing, goes to
    ''' the tool, and any exception becomes an error object naming the tool.
    ''' </summary>
    Friend Shared Function ExecuteTool(tool As Tool, params As JToken) As String
        If tool Is Nothing Then
            Throw New ArgumentNullException(NameOf(tool))
        End If

        Try
            ' Execute the tool with arguments
            Dim arguments = params("arguments")
            Return tool.Execute(arguments)

        Catch ex As Exception
            Return JsonConvert.SerializeObject(New With {
                .[error] = New With {
                    .message = "Error executing tool: " & tool.Name & " - " & ex.Message
                }
            })
        End Try
    End Function

End Class
