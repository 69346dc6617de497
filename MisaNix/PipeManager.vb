' Runs a background listener on a named pipe and answers line-delimited JSON requests.
' StartPipeServer stores the tool registry in a shared field and starts a thread whose loop
' creates a fresh pipe server after every disconnect or error. Each line read goes to
' ProcessPipeRequest, which dispatches on the method name to the handshake, tool listing and
' calling, and prompt handlers. Replies are anonymous objects serialized with Json.NET. An empty
' string from the dispatcher means nothing is written back.
Imports System.IO
Imports System.IO.Pipes
Imports System.Security.Principal
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


''' <summary>
''' Serves JSON-RPC 2.0 over the named pipe "CalmetoMCP". Each message is one line, and only one
''' client is served at a time.
''' </summary>
Class PipeManager

    ''' <summary>
    ''' Holds the started thread; nothing in this class joins or stops it.
    ''' </summary>
    Private Shared pipeThread As Thread
    ''' <summary>
    ''' Assigned by StartPipeServer before the thread starts and read by the tools/list and
    ''' tools/call branches for every connection; calling StartPipeServer again would replace it.
    ''' </summary>
    Private Shared _tools As Tools
    ''' <summary>
    ''' Returns at once; all pipe work runs on the background thread started at the end.
    ''' </summary>
    Friend Shared Sub StartPipeServer(tools As Tools)
        _tools = tools

        ' Define the thread method directly as a local Sub
        Dim listenerLoop As ThreadStart = Sub()


                                              Dim connectionAttempts As Integer = 0
                                              ' Never set to True in this Sub, so the loop ends
                                              ' only with the process.
                                              Dim shouldExit As Boolean = False
                                              ' Loop to listen for connections
                                              While Not shouldExit
                                                  ' Any exception while building the pipe, waiting,
                                                  ' reading or writing ends the current connection and
                                                  ' lands in the Catch below; the loop then builds a
                                                  ' new server.
                                                  Try
                                                      ' Create security settings that allow the current user to connect
                                                      ' Only Windows has pipe ACLs; elsewhere (Mono) the pipe is a Unix socket and takes none.
                                                      Dim pipeSecurity As System.IO.Pipes.PipeSecurity = If(Environment.OSVersion.Platform = PlatformID.Win32NT, New System.IO.Pipes.PipeSecurity(), Nothing)
                                                      ' On Windows the current user gets full control of
                                                      ' the pipe; with Nothing the server is created with
                                                      ' default pipe security.
                                                      If pipeSecurity IsNot Nothing Then
                                                      Using identity = WindowsIdentity.GetCurrent()
                                                          ' identity.User is the current user's security
                                                          ' identifier, which is what the access rule is keyed
                                                          ' on.
                                                          Dim rule As New System.IO.Pipes.PipeAccessRule(identity.User,
                                                        System.IO.Pipes.PipeAccessRights.FullControl,
                                                        System.Security.AccessControl.AccessControlType.Allow)
                                                          pipeSecurity.AddAccessRule(rule)
                                                      End Using
                                                      End If

                                                      ' Create a new named pipe server for each connection
                                                      Using pipeServer As New System.IO.Pipes.NamedPipeServerStream(
                                                    "CalmetoMCP",
                                                    System.IO.Pipes.PipeDirection.InOut,
                                                    1,
                                                    System.IO.Pipes.PipeTransmissionMode.Byte,
                                                    System.IO.Pipes.PipeOptions.Asynchronous,
                                                    0,  ' Input buffer size
                                                    0,  ' Output buffer size
                                                    pipeSecurity)

                                                          ' Wait for a client to connect
                                                          pipeServer.WaitForConnection()

                                                          ' Incremented only after a client has connected, so
                                                          ' failures before WaitForConnection returns are not
                                                          ' counted.
                                                          connectionAttempts += 1

                                                          ' Create reader and writer
                                                          Using reader As New StreamReader(pipeServer)
                                                              ' AutoFlush sends each WriteLine through to the pipe
                                                              ' at once, so the client gets each reply while the
                                                              ' connection stays open.
                                                              Using writer As New StreamWriter(pipeServer) With {.AutoFlush = True}

                                                                  ' Process incoming messages
                                                                  Dim responseCount As Integer = 0
                                                                  ' Read the next message as a single line
                                                                  Dim request As String = reader.ReadLine()

                                                                  ' ReadLine returns Nothing once the client
                                                                  ' disconnects, which ends this connection; the Using
                                                                  ' blocks then dispose the streams and the outer loop
                                                                  ' starts over.
                                                                  While request IsNot Nothing
                                                                      ' Counts every line handled on this connection,
                                                                      ' including notifications that get no reply.
                                                                      responseCount += 1
                                                                      ' Process the request based on its method
                                                                      Dim response As String = ProcessPipeRequest(request)

                                                                      ' Send the response
                                                                      If Not String.IsNullOrEmpty(response) Then
                                                                          ' An empty response stands for a notification or an
                                                                          ' error with no known id, so no line is written for
                                                                          ' it.
                                                                          writer.WriteLine(response)
                                                                      End If

                                                                      ' Get the next message as a single line
                                                                      request = reader.ReadLine()
                                                                  End While
                                                              End Using
                                                          End Using
                                                      End Using
                                                  Catch ex As Exception
                                                      ' The exception is dropped; the one-second pause
                                                      ' keeps a failure that repeats on every attempt from
                                                      ' spinning the CPU.
                                                      Threading.Thread.Sleep(1000)
                                                  End Try
                                              End While
                                          End Sub

        pipeThread = New Thread(listenerLoop)
        ' Must be set before Start; a background thread blocked in WaitForConnection does not keep
        ' the process alive.
        pipeThread.IsBackground = True
        pipeThread.Start()
    End Sub
    ''' <summary>
    ''' Turns one request line into one reply line, or into an empty string when no reply is due.
    ''' Error codes are -32601 for an unknown method, -32602 for an unknown tool and -32603 for
    ''' internal failures.
    ''' </summary>
    Private Shared Function ProcessPipeRequest(jsonRequest As String) As String
        ' Parse the JSON-RPC request
        Try
            Dim request As JObject = JObject.Parse(jsonRequest)
            ' The null-conditional leaves rpcMethod as Nothing when the method member is absent,
            ' which matches no Case and falls to Case Else.
            Dim rpcMethod As String = request("method")?.ToString()
            ' The id is echoed back as the same token, so string and numeric ids keep their type;
            ' a missing or JSON-null id marks a notification.
            Dim id As JToken = request("id")

            ' If this is a notification (no id), don't respond
            Dim isNotification As Boolean = (id Is Nothing OrElse id.Type = JTokenType.Null)

            ' Handle different method types
            Select Case rpcMethod
                ' Answers the handshake with a fixed protocol version and server name and version,
                ' and advertises tools and prompts as capabilities with empty option objects.
                Case "initialize"
                    ' Handle initialize request
                    Return JsonConvert.SerializeObject(New With {
                Key .jsonrpc = "2.0",
                Key .id = id,
                Key .result = New With {
                    Key .protocolVersion = "2024-11-05",
                    Key .capabilities = New With {Key .tools = New JObject(), Key .prompts = New JObject()},
                    Key .serverInfo = New With {Key .name = "CalmetoMCP", Key .version = "1.0.0"}
                }
            })

                ' Both spellings of the post-handshake notification are accepted, and neither gets
                ' a reply.
                Case "notifications/initialized", "initialized"
                    ' Handle initialization complete notification (no response needed)
                    ' Connection established and ready
                    Return "" ' No response needed

                ' ToolsHandler returns JSON text; parsing it into a JObject nests it in result as
                ' an object rather than as an escaped string.
                Case "tools/list"
                    ' Handle tools/list request
                    Try

                        ' Parse it into a JObject
                        Dim toolsListResponse As JObject = JObject.Parse(ToolsHandler.GetToolsList(_tools))

                        ' Create response with the tools
                        Return JsonConvert.SerializeObject(New With {
                    Key .jsonrpc = "2.0",
                    Key .id = id,
                    Key .result = toolsListResponse
                })
                    Catch ex As Exception
                        ' Handle error parsing or creating response
                        Return JsonConvert.SerializeObject(New With {
                    Key .jsonrpc = "2.0",
                    Key .id = id,
                    Key .[error] = New With {Key .code = -32603, Key .message = "Internal error: " & ex.Message}
                })
                    End Try


                Case "tools/call"
                    ' Handle tools/call request
                    Try
                        ' If params is absent, indexing Nothing below throws, and the Catch
                        ' returns -32603 instead of the unknown-tool error.
                        Dim params As JToken = request("params")
                        Dim toolName As String = params("name")?.ToString()

                        ' Call the tool and get results
                        Dim searchTool As Tool = _tools.GetToolByName(toolName)
                        ' An unrecognised name gets the invalid-params code, with the name
                        ' included in the message.
                        If searchTool Is Nothing Then
                            Return PipeHelpers.CreateErrorResponse(id, -32602, "Unknown tool " & toolName)
                        End If

                        ' The whole params token is passed on, so the tool reads its own arguments
                        ' from it; the returned text becomes a single text content item.
                        Return CreateSuccessResponse(id, ToolsHandler.ExecuteTool(searchTool, params))

                    Catch ex As Exception
                        ' Handle error executing the tool
                        Return JsonConvert.SerializeObject(New With {
                Key .jsonrpc = "2.0",
                Key .id = id,
                Key .[error] = New With {Key .code = -32603, Key .message = "Internal error: " & ex.Message}
            })
                    End Try

                ' Prompt requests are answered entirely by MCPPromptHandler; prompts/get receives
                ' the whole request, not just the id.
                Case "prompts/list"
                    Return MCPPromptHandler.GetListOfPromptsAsResponse(id)

                Case "prompts/get"
                    Return MCPPromptHandler.GetPromptText(request)

                ' Ignored: requests are handled one at a time on the listener thread, so no
                ' earlier request is still running when a cancellation arrives.
                Case "notifications/cancelled"
                    Return ""
                Case Else
                    ' Handle unknown method
                    If Not isNotification Then
                        ' A request that carries an id gets -32601 naming the method; an unknown
                        ' notification falls through to an empty reply.
                        Return JsonConvert.SerializeObject(New With {
                    Key .jsonrpc = "2.0",
                    Key .id = id,
                    Key .[error] = New With {Key .code = -32601, Key .message = "Method not found:  " & rpcMethod}
                })

                    End If
                    Return ""
            End Select

        Catch ex As Exception
            ' Handle JSON parsing errors
            Dim errorId As Object = Nothing
            ' The request is parsed again only to recover its id; if the first failure was in
            ' parsing, this parse fails too and the id stays unknown.
            Try
                Dim errorRequest As JObject = JObject.Parse(jsonRequest)
                errorId = errorRequest("id")
            Catch
                ' If we can't parse the request, we don't know the id
            End Try

            ' With no id, no reply can be matched to the request, so the failure is dropped and
            ' nothing is written.
            If errorId IsNot Nothing Then
                Return JsonConvert.SerializeObject(New With {
            Key .jsonrpc = "2.0",
            Key .id = errorId,
            Key .[error] = New With {Key .code = -32603, Key .message = "Internal error: " & ex.Message}
        })
            End If
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Wraps tool output as a result holding one text content item. For example, id 3 and text ok
    ''' give {"jsonrpc":"2.0","id":3,"result":{"content":[{"type":"text","text":"ok"}]}}.
    ''' </summary>
    Public Shared Function CreateSuccessResponse(id As JToken, text As String, Optional metadata As Object = Nothing) As String
        Dim response = New With {
        Key .jsonrpc = "2.0",
        Key .id = id,
        Key .result = New With {
            Key .content = {New With {Key .[type] = "text", Key .text = text}},
            Key .metadata = metadata
        }
    }
        ' Camel casing leaves these already lower-case keys unchanged, and ignoring nulls drops
        ' metadata when it is Nothing, so the default call produces the form above.
        Dim settings As New JsonSerializerSettings With {
        .Formatting = Formatting.None,
        .NullValueHandling = NullValueHandling.Ignore,
        .ContractResolver = New Newtonsoft.Json.Serialization.CamelCasePropertyNamesContractResolver()
    }
        Return JsonConvert.SerializeObject(response, settings)
    End Function
End Class
