' Serves a fixed set of named prompts over JSON-RPC. A lazily built dictionary maps each prompt
' name to a definition, and each definition's generator assembles a short conversation of user and
' assistant messages. Most generators fill their text by joining files read from a Prompts folder
' under the library location. The load prompt instead embeds model text produced by a
' copy-formulas command, run on the caller's synchronization context or on an STA thread.
' GetPromptText looks up a requested name, runs its generator and wraps the messages in a JSON-RPC
' 2.0 result, while GetListOfPromptsAsResponse returns every definition.
Imports System.Threading
Imports System.Text
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ModelMaker

Public Class MCPPromptHandler
    ''' <summary>
    ''' Evaluated once when the class is first used; every file name given to getPromptTextFromFiles
    ''' is combined with this folder and must resolve inside it.
    ''' </summary>
    Private Shared ReadOnly Property BasePath As String = System.IO.Path.Combine(ModelMakerEngine.ModelMakerOptions.LibraryLocation, "Prompts")
    ' Store prompts in a dictionary for easy access
    Friend Shared ReadOnly Property Prompts As Dictionary(Of String, PromptDefinition)
        Get
            If _prompts Is Nothing Then
                _prompts = InitializePrompts()
            End If
            Return _prompts
        End Get
    End Property
    Private Shared _prompts As Dictionary(Of String, PromptDefinition)

    ''' <summary>
    ''' Registers six prompts whose names match their keys, and Add would throw if a key were
    ''' repeated. Generators are bound with AddressOf and run only when a prompt is requested, so
    ''' prompt files are read per request, not here.
    ''' </summary>
    Private Shared Function InitializePrompts() As Dictionary(Of String, PromptDefinition)
        Dim promptDefs As New Dictionary(Of String, PromptDefinition)

        ' Define each prompt with its parameters
        promptDefs.Add("scope", New PromptDefinition With {
            .Name = "scope",
            .Description = "Define the scope and requirements for a financial model",
            .Arguments = {},
            .ResponseGenerator = AddressOf scopePromptGenerator
        })

        promptDefs.Add("build", New PromptDefinition With {
            .Name = "build",
            .Description = "Build a financial model based on a formal scope and requirements",
            .Arguments = {},
            .ResponseGenerator = AddressOf buildPromptGenerator
        })

        promptDefs.Add("review", New PromptDefinition With {
            .Name = "review",
            .Description = "Review the current model for potential issues",
            .Arguments = {},
            .ResponseGenerator = AddressOf reviewPromptGenerator
        })

        promptDefs.Add("load", New PromptDefinition With {
            .Name = "load",
            .Description = "Load the current Openbox model into Claude, to allow it to be reviewed or edited",
            .Arguments = {},
            .ResponseGenerator = AddressOf loadModelFromOB
        })

        promptDefs.Add("explain model", New PromptDefinition With {
            .Name = "explain model",
            .Description = "Explain a model, with reference to a scope and requirements.",
            .Arguments = {},
            .ResponseGenerator = AddressOf explainPromptGenerator
        })

        promptDefs.Add("review against scope", New PromptDefinition With {
            .Name = "review against scope",
            .Description = "Review the current model against the scope and requirements",
            .Arguments = {},
            .ResponseGenerator = AddressOf reviewScopePromptGenerator
        })

        Return promptDefs
    End Function

    ''' <summary>
    ''' When the caller has a SynchronizationContext, Send runs the delegate synchronously on it and
    ''' returns only after it finishes, so result is set before it is read. Without one, the work
    ''' moves to a new STA thread. If there is no active container, the null-conditional hands
    ''' Nothing to the command as the project.
    ''' </summary>
    Private Shared Function getCurrentDRATAREXModel() As String
        Dim currentContext As SynchronizationContext = SynchronizationContext.Current

        If currentContext IsNot Nothing Then
            Dim result As String = Nothing
            currentContext.Send(Sub()
                                    Dim cmd As New Commands.CopyFormulasCommand(AppContainer.ActiveContainer?.MainScreen.Project)
                                    cmd.Execute(Nothing)
                                    result = cmd.LastModel
                                End Sub, Nothing)
            Return result
        Else
            Return RunOnSTAThread()
        End If
    End Function
    ''' <summary>
    ''' Runs the same copy command on a new single-threaded apartment thread and blocks on Join, so
    ''' result is read only after the thread has written it.
    ''' </summary>
    Private Shared Function RunOnSTAThread() As String
        Dim result As String = Nothing

        Dim thread As New Thread(Sub()
                                     Dim cmd As New Commands.CopyFormulasCommand(AppContainer.ActiveContainer?.MainScreen.Project)
                                     cmd.Execute(Nothing)
                                     result = cmd.LastModel
                                 End Sub)

        ' The apartment state has to be set before Start; setting it afterwards throws.
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        thread.Join() ' Wait for thread to complete

        Return result
    End Function

    ''' <summary>
    ''' One user message asks the assistant to drop earlier context and summarise the embedded
    ''' model. If the model text is Nothing, &amp; treats it as empty, so the message ends after the
    ''' two blank lines.
    ''' </summary>
    Private Shared Function loadModelFromOB() As PromptMessage()
        Dim messages As New List(Of PromptMessage)
        Dim currentModel As String = getCurrentDRATAREXModel()
        Dim userMessage1 As New PromptMessage With {
           .Role = "user",
           .Content = New MessageContent With {
               .Text = "Here is a conceptual model. Please forget any model you may previously have been working with, and be ready to review and modify this model according to my instructions." & "Once you have processed the model, please give me a short summary of it to confirm that you have understood it. Short, in thise case, is a few paragraphs. Here is the model:" & System.Environment.NewLine & System.Environment.NewLine & currentModel
           }
       }
        messages.Add(userMessage1)
        Return messages.ToArray
    End Function

    ''' <summary>
    ''' One user message holding a single checklist file; if reading fails, the error text is sent
    ''' as the message instead.
    ''' </summary>
    Private Shared Function reviewPromptGenerator() As PromptMessage()
        Dim messages As New List(Of PromptMessage)


        Dim userMessage1 As New PromptMessage With {
            .Role = "user",
            .Content = New MessageContent With {
                .Text = getPromptTextFromFiles("B001 model_refinement_checks.md")
            }
        }
        messages.Add(userMessage1)
        Return messages.ToArray
    End Function

    ''' <summary>
    ''' The user turn joins the review instructions and three guidance files with a newline,
    ''' followed by a stored assistant reply. Each getPromptTextFromFiles call fails on its own, so
    ''' a missing file replaces only its own part with an error string.
    ''' </summary>
    Private Shared Function reviewScopePromptGenerator() As PromptMessage()
        Dim messages As New List(Of PromptMessage)

        Dim userMessage1 As New PromptMessage With {
            .Role = "user",
            .Content = New MessageContent With {
                .Text = getPromptTextFromFiles("B005 review against scope.md") & vbNewLine & getPromptTextFromFiles(New List(Of String) From {"0. readability_instructions.md",
                                                                                                                                               "5. complete-formula-template.md",
                                                                                                                                               "2. guidance_model_scope_overview.md"})
            }
        }
        messages.Add(userMessage1)

        Dim assistantMessage As New PromptMessage With {
            .Role = "assistant",
            .Content = New MessageContent With {
                .Text = getPromptTextFromFiles("B005 response.txt")
            }
        }
        messages.Add(assistantMessage)

        Return messages.ToArray
    End Function

    ''' <summary>
    ''' Same user-then-assistant shape: explanation instructions plus the formula template, then a
    ''' stored response.
    ''' </summary>
    Private Shared Function explainPromptGenerator() As PromptMessage()
        Dim messages As New List(Of PromptMessage)


        Dim userMessage1 As New PromptMessage With {
           .Role = "user",
           .Content = New MessageContent With {
               .Text = getPromptTextFromFiles("B004 model_explain_agent.md") & vbNewLine & getPromptTextFromFiles(New List(Of String) From {"5. complete-formula-template.md"})
           }
       }
        messages.Add(userMessage1)

        Dim assistantMessage As New PromptMessage With {
            .Role = "assistant",
            .Content = New MessageContent With {
                .Text = getPromptTextFromFiles("B004 response.txt")
            }
        }
        messages.Add(assistantMessage)

        Return messages.ToArray
    End Function

    ''' <summary>
    ''' Messages go user, assistant, user: the build instructions, a stored reply, then one turn
    ''' carrying seven reference files joined by newlines, including two example scope and
    ''' conceptual-model pairs.
    ''' </summary>
    Private Shared Function buildPromptGenerator() As PromptMessage()
        Dim messages As New List(Of PromptMessage)

        ' Create the first user message
        Dim userMessage1 As New PromptMessage With {
            .Role = "user",
            .Content = New MessageContent With {
                .Text = getPromptTextFromFiles("A002 model_build_agent.md")
            }
        }
        messages.Add(userMessage1)

        Dim assistantMessage As New PromptMessage With {
            .Role = "assistant",
            .Content = New MessageContent With {
                .Text = getPromptTextFromFiles("A002 response.txt")
            }
        }
        messages.Add(assistantMessage)

        ' Create the second user message
        Dim userMessage2 As New PromptMessage With {
            .Role = "user",
            .Content = New MessageContent With {
                .Text = getPromptTextFromFiles(New List(Of String) From {"0. readability_instructions.md",
                                                "4. skeleton-model.md",
                                                "5. complete-formula-template.md",
                                                "Scope Overview - Healthspan.md",
                                                "Conceptual model - Healthspan.md",
                                                "Scope Overview - Alverex.md",
                                                "Conceptual model - Alverex.md"
                                               })
            }
        }
        messages.Add(userMessage2)

        Return messages.ToArray()
    End Function

    ''' <summary>
    ''' Same three-turn sequence as the build prompt, with scope instructions and six scope
    ''' templates and examples in the last turn.
    ''' </summary>
    Private Shared Function scopePromptGenerator() As PromptMessage()
        Dim messages As New List(Of PromptMessage)

        ' Create the first user message
        Dim userMessage1 As New PromptMessage With {
            .Role = "user",
            .Content = New MessageContent With {
                .Text = getPromptTextFromFiles("A001 model_scope_overview_agent.md")
            }
        }
        messages.Add(userMessage1)

        Dim assistantMessage As New PromptMessage With {
            .Role = "assistant",
            .Content = New MessageContent With {
                .Text = getPromptTextFromFiles("A001 response.txt")
            }
        }
        messages.Add(assistantMessage)

        ' Create the second user message
        Dim userMessage2 As New PromptMessage With {
            .Role = "user",
            .Content = New MessageContent With {
                .Text = getPromptTextFromFiles(New List(Of String) From {"0. readability_instructions.md",
                                                "1. requirements_extract_template.md",
                                                "2. guidance_model_scope_overview.md",
                                                "3. skeleton_model_scope_overview.md",
                                                "Scope Overview - Healthspan.md",
                                                "Scope Overview - Alverex.md"
                                               })
            }
        }
        messages.Add(userMessage2)

        Return messages.ToArray()
    End Function

    ''' <summary>
    ''' Wraps one name in a list, so a single file gets the same checks, shortcut fallback and error
    ''' strings.
    ''' </summary>
    Friend Shared Function getPromptTextFromFiles(filePath As String) As String
        Return getPromptTextFromFiles(New List(Of String) From {filePath})
    End Function

    ''' <summary>
    ''' Reads each named file under BasePath in order and puts one line break between contents, with
    ''' none before the first or after the last; files holding "x" and "y" give "x", newline, "y".
    ''' Nothing is thrown to the caller: the first bad name, missing file or exception returns only
    ''' an error string, and text gathered from earlier files is discarded.
    ''' </summary>
    Friend Shared Function getPromptTextFromFiles(filePaths As List(Of String)) As String

        Dim combinedText As New StringBuilder()

        Try
            For i As Integer = 0 To filePaths.Count - 1
                Dim filePath As String = filePaths(i)

                ' Security check - prevent directory traversal
                If String.IsNullOrWhiteSpace(filePath) OrElse
                          filePath.Contains("..") OrElse
                          filePath.Contains(":") OrElse
                          Path.GetInvalidPathChars().Any(Function(c) filePath.Contains(c)) Then
                    ' Names that are empty, contain "..", contain a colon or contain invalid path
                    ' characters are refused before any file-system access.
                    Return $"Invalid path: {filePath}"
                End If

                ' Combine with base path
                Dim fullPath As String = Path.Combine(BasePath, filePath)

                ' Check if within allowed base path
                If Not Path.GetFullPath(fullPath).StartsWith(Path.GetFullPath(BasePath), StringComparison.OrdinalIgnoreCase) Then
                    ' Catches names that pass the character checks but still resolve elsewhere.
                    ' For example, "\notes.md" is rooted, so Path.Combine returns it unchanged,
                    ' and its full path does not start with the Prompts folder. The comparison
                    ' ignores case.
                    Return $"Path outside allowed directory: {filePath}"
                End If

                Dim targetPath As String = fullPath

                ' Check if file exists
                If Not File.Exists(targetPath) Then
                    ' Check if a .lnk file with the same name exists
                    Dim shortcutPath As String = Path.ChangeExtension(targetPath, "lnk")

                    ' ChangeExtension replaces the last extension, so "B004 response.txt" falls
                    ' back to "B004 response.lnk" in the same folder.
                    If File.Exists(shortcutPath) Then
                        ' Resolve the shortcut
                        Dim resolvedPath As String = ShortcutHelper.GetShortcutTarget(shortcutPath)

                        ' If the shortcut resolves to a valid file, update targetPath
                        If Not String.IsNullOrEmpty(resolvedPath) AndAlso File.Exists(resolvedPath) Then
                            ' GetShortcutTarget returns an empty string on failure, and the test
                            ' above treats that the same as a missing target.
                            targetPath = resolvedPath
                        Else
                            Return $"Shortcut target not found or invalid: {filePath}"
                        End If
                    Else
                        Return $"File not found: {filePath}"
                    End If
                End If

                ' Read the file content
                Dim fileContent As String = File.ReadAllText(targetPath)

                ' Add content
                If combinedText.Length > 0 Then
                    combinedText.AppendLine()  ' Just add newline without separator
                End If
                combinedText.Append(fileContent)
            Next

            Return combinedText.ToString()
        Catch ex As Exception
            Return $"Error reading files: {ex.Message}"
        End Try
    End Function

    ''' <summary>
    ''' Reads id as an integer and params.name as a string, gathers optional arguments, runs the
    ''' named generator and returns a JSON-RPC 2.0 result carrying the same id.
    ''' </summary>
    Friend Shared Function GetPromptText(request As JObject) As String
        Dim id = request("id").Value(Of Integer)
        Dim params = request("params")
        Dim name = params("name").Value(Of String)

        ' Get arguments if present
        Dim arguments As New Dictionary(Of String, String)
        Dim argsToken = params("arguments")
        ' Arguments are collected only when present as a JSON object, and each value is stored via
        ' ToString, so {"n": 5} becomes "5".
        If argsToken IsNot Nothing AndAlso argsToken.Type = JTokenType.Object Then
            For Each prop As JProperty In DirectCast(argsToken, JObject).Properties()
                arguments(prop.Name) = prop.Value.ToString()
            Next
        End If

        ' Check if prompt exists
        Dim promptDef As PromptDefinition
        Dim responseMessages As PromptMessage()
        ' An unknown name throws ArgumentException, so no response string is produced for it.
        If Prompts.ContainsKey(name) Then
            promptDef = Prompts(name)
        Else
            Throw New ArgumentException(name & " is not a valid prompt name.")
        End If


        ' Define the response messages
        responseMessages = promptDef.ResponseGenerator.Invoke(arguments)

        ' Create the response
        Return JsonConvert.SerializeObject(
                    New JsonRpcResponse With {
                        .JsonRpc = "2.0",
                        .Id = id,
                        .Result = New PromptGetResult With {
                            .Messages = responseMessages
                        }
                    })
    End Function

    ''' <summary>
    ''' Lists every registered prompt in the dictionary's enumeration order and passes requestId
    ''' through as given.
    ''' </summary>
    Friend Shared Function GetListOfPromptsAsResponse(requestId As JToken) As String

        Dim promptsList As List(Of PromptDefinition) = Prompts.Values.ToList

        Dim promptsListResult = New PromptsListResult With {
                .Prompts = promptsList.ToArray()
            }

        Return JsonConvert.SerializeObject(
                    New JsonRpcResponse With {
                        .JsonRpc = "2.0",
                        .Id = requestId,
                        .Result = promptsListResult
                    })
    End Function


End Class
