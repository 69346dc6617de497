Imports System.IO
Imports System.IO.Pipes
Imports System.Threading
Imports MisaNix
Imports ModelMakerEngine
Imports Newtonsoft.Json.Linq

''' <summary>The MCP server on the pipe and the COM API, as the started add-in serves them.</summary>
<Collection("Addin")>
Public Class McpTests
    Private ReadOnly started As StartedAddin
    ''' <summary>
    ''' "\n" is two plain characters in VB. Inside the JSON request, the server's parser reads it as
    ''' a newline, so the text holds four lines. [Volume] is never defined and [Costs] has no
    ''' formula, which gives the problems the tests below expect.
    ''' </summary>
    Private Const ThreeLines As String = "[Revenue] = [Price] * [Volume] {USD}\n[Price] = 10 {USD}\n[Costs] =\n<r>Revenue, -Costs</r>"

    Public Sub New(started As StartedAddin)
        Me.started = started
        ' The user chose earlier to hide the "replace the open model?" alert.
        ModelMakerOptions.HiddenAlerts = "ModelBeingReplacedMustBeClosed"
    End Sub

    ''' <summary>
    '''    Sends each request line and returns the answer lines (Nothing where none came). The server
    '''    makes a new pipe after each client, so a client coming at once may meet the old one closing
    '''    (a reset before anything was read): it then connects again.
    ''' </summary>
    Private Shared Function Talk(ParamArray requests As String()) As List(Of JObject)
        ' Retries up to ten times, 300 ms apart. It retries only when the IOException comes before
        ' any answer was read. After that the exception propagates, because the server may already
        ' have acted on the earlier requests.
        For attempt = 1 To 10
            Dim answers As New List(Of JObject)
            Try
                Using pipe As New NamedPipeClientStream(".", "CalmetoMCP", PipeDirection.InOut)
                    pipe.Connect(20000)
                    Dim reader As New StreamReader(pipe)
                    Dim writer As New StreamWriter(pipe) With {.AutoFlush = True}
                    For Each r In requests
                        ' Requests are written with single quotes and turned into JSON double
                        ' quotes here. A request therefore cannot carry a real apostrophe.
                        writer.WriteLine(r.Replace("'", """"))
                        ' A notification gets no answer.
                        If r.Contains("'id'") Then answers.Add(JObject.Parse(reader.ReadLine())) Else answers.Add(Nothing)
                    Next
                End Using
                ' Reading one line per request that has an id relies on the server answering every
                ' request in order on the same connection.
                Return answers
            Catch ex As IOException When answers.Count = 0
                Thread.Sleep(300)
            End Try
        Next
        Throw New IOException("The pipe kept resetting")
    End Function

    Private Shared Function CallTool(name As String, args As String) As String
        ' Sends one tools/call request and returns the text of the first content item. It expects
        ' a result, so an error answer cannot be read this way.
        Return Talk("{'jsonrpc':'2.0','id':1,'method':'tools/call','params':{'name':'" & name & "','arguments':" & args & "}}")(0)("result")("content")(0)("text").ToString()
    End Function

    <Fact>
    Public Sub Pipe_AnswersInitializeListsAndErrors()
        ' All seven requests share one connection, covering an unknown method, an unknown tool and
        ' a tools/call with no params. The JSON-RPC codes below are method not found (-32601),
        ' invalid params (-32602) and internal error (-32603).
        Dim a = Talk("{'jsonrpc':'2.0','id':1,'method':'initialize','params':{}}",
                     "{'jsonrpc':'2.0','method':'notifications/initialized'}",
                     "{'jsonrpc':'2.0','id':2,'method':'tools/list'}",
                     "{'jsonrpc':'2.0','id':3,'method':'prompts/list'}",
                     "{'jsonrpc':'2.0','id':4,'method':'no/such'}",
                     "{'jsonrpc':'2.0','id':5,'method':'tools/call','params':{'name':'no_such_tool'}}",
                     "{'jsonrpc':'2.0','id':6,'method':'tools/call'}")
        Assert.Equal("CalmetoMCP", a(0)("result")("serverInfo")("name").ToString())
        Assert.Equal(JTokenType.Object, a(0)("result")("capabilities")("tools").Type)
        Assert.Equal(JTokenType.Object, a(0)("result")("capabilities")("prompts").Type)
        Assert.Null(a(1))
        Assert.Equal(2, a(2)("id").Value(Of Integer))
        Assert.Contains("get_validation_results", a(2)("result")("tools").Select(Function(t) t("name").ToString()))
        ' The server is expected to list exactly 10 tools and 6 prompts.
        Assert.Equal(10, a(2)("result")("tools").Count())
        Assert.Equal(6, a(3)("result")("prompts").Count())
        Assert.Equal(-32601, a(4)("error")("code").Value(Of Integer))
        Assert.Equal(5, a(5)("id").Value(Of Integer))
        Assert.Equal(-32602, a(5)("error")("code").Value(Of Integer))
        Assert.Equal("Unknown tool no_such_tool", a(5)("error")("message").ToString())
        Assert.Equal(-32603, a(6)("error")("code").Value(Of Integer))
        ' Each listed prompt is then fetched by its name on one connection, so a listed prompt
        ' that cannot be built fails here.
        Dim getEachListed = a(3)("result")("prompts").Select(Function(p) "{'jsonrpc':'2.0','id':9,'method':'prompts/get','params':{'name':'" & p("name").ToString() & "'}}").ToArray()
        Assert.All(Talk(getEachListed), Sub(answer) Assert.NotNull(answer("result")))
    End Sub

    <Theory>
    <InlineData("scope", 3)>
    <InlineData("build", 3)>
    <InlineData("review", 1)>
    <InlineData("load", 1)>
    <InlineData("explain model", 2)>
    <InlineData("review against scope", 2)>
    Public Sub PromptsGet_BuildsEachPromptFromItsFiles(name As String, messages As Integer)
        Dim m = Talk("{'jsonrpc':'2.0','id':7,'method':'prompts/get','params':{'name':'" & name & "'}}")(0)("result")("messages")
        Assert.Equal(messages, m.Count())
        ' A missing prompt file would show up as "File not found" text, so each prompt's files
        ' must exist.
        Assert.All(m, Sub(x) Assert.DoesNotContain("not found", x("content")("text").ToString()))
    End Sub

    <Fact>
    Public Sub PromptFiles_MissingGivesFileNotFound_ShortcutIsFollowed()
        ' A missing prompt file gives a message string rather than an exception.
        Assert.Equal("File not found: no such.md", MCPPromptHandler.getPromptTextFromFiles("no such.md"))
        Dim folder = Path.Combine(ModelMakerOptions.LibraryLocation, "Prompts")
        Dim target = Path.GetTempFileName()
        File.WriteAllText(target, "linked prompt")
        ' A symbolic link named "zz linked.lnk" is made in the prompts folder. Asking for "zz
        ' linked.md" is expected to read through it to the target. Any link left by an earlier run
        ' is deleted first, and this one is deleted in Finally.
        Dim link = Path.Combine(folder, "zz linked.lnk")
        File.Delete(link)
        Process.Start("ln", $"-s ""{target}"" ""{link}""").WaitForExit()
        Try
            Assert.Equal("linked prompt", MCPPromptHandler.getPromptTextFromFiles("zz linked.md"))
        Finally
            File.Delete(link)
        End Try
    End Sub

    <Fact>
    Public Sub PasteThreeLines_ValidateGivesTheirProblems_CurrentIssuesTheSame()
        ' replace_existing replaces the open model. The alert that would ask about this is hidden
        ' by the constructor.
        Assert.Equal("Pasted scope To Calmeto", CallTool("paste_scope", "{'text':'" & ThreeLines & "','replace_existing':true}"))
        Dim found = CallTool("validate", "{}")
        Assert.Contains("error: [Revenue] refers to [Volume], which is not in the model", found)
        Assert.Contains("warning: [Costs] is a placeholder with no formula", found)
        ' The current-issues tool is expected to give the same text that validate just gave.
        Assert.Equal(found, CallTool("get_current_issues", "{}"))
        ' The load prompt includes the open model. The pasted [Price] line is expected back with
        ' its units.
        Assert.Contains("[Price] = 10 {USD}", Talk("{'jsonrpc':'2.0','id':8,'method':'prompts/get','params':{'name':'load'}}")(0).ToString())
    End Sub

    <Fact>
    Public Sub Submit_OneAtATime_StatusThenResults()
        Dim id = CLng(CallTool("submit_model", "{'text':'" & ThreeLines & "'}"))
        Assert.True(id > 0)
        ' A second submission while the first is pending gets "0", so only one submission runs at
        ' a time.
        Assert.Equal("0", CallTool("submit_model", "{'text':'[A] = 1'}"))
        ' Polls the status until "ready", for up to 60 seconds.
        Assert.True(SpinWait.SpinUntil(Function() CallTool("get_status", "{'submission_id':" & id & "}") = "ready", 60000))
        Dim json = JObject.Parse(CallTool("get_validation_results", "{'submission_id':" & id & "}"))
        Assert.False(json("ok").Value(Of Boolean))
        Assert.Contains("UnknownItem", json("problems").Select(Function(p) p("code").ToString()))
        ' The summary counts one error for [Volume] and one warning for [Costs].
        Assert.StartsWith("2 problem(s): 1 error(s), 1 warning(s).", CallTool("get_validation_text", "{'submission_id':" & id & "}"))
        ' An id that was never issued reports "unknown".
        Assert.Equal("unknown", CallTool("get_status", "{'submission_id':" & (id + 1) & "}"))
    End Sub

    <Fact>
    Public Sub ComApi_SubmitsAndReports()
        ' The COM API object is the one the fixture's add-in exposes, so its submissions share
        ' state with the pipe tests.
        Dim api = DirectCast(started.Addin.AddinAutomationObject, ICalmetoApi)
        Assert.Equal(1, api.ApiVersion)
        Assert.Equal("0.11", api.LanguageVersion)
        Dim id = api.SubmitModel("[Cash] = BEG() + [Income]" & vbLf & "[Income] = 5", True, True)
        Assert.True(SpinWait.SpinUntil(Function() api.GetStatus(id) = "ready", 60000))
        Assert.True(api.IsModelOpen)
        Assert.Contains("""ok"":true", api.GetValidationJson(id))
        Assert.Equal("No problems found.", api.GetValidationText(id))
        ' An id that was never issued shows up as NotFound in the JSON.
        Assert.Contains("NotFound", api.GetValidationJson(id + 1))
    End Sub
End Class
