' Tests each job of the program against a gateway played by an HttpListener on 127.0.0.1, which
' answers the one request it gets with a fixed reply and hands that request back to the test.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports EvreRia.EvreRia.Messaging.Models.[Single]
Imports EvreRia.EvreRia.Messaging.Services
Imports Xunit

Public Class JobTests

    Private Const Reply = "{""message"":""Message accepted."",""success"":true,""message_id"":""abc123""}"

    ''' <summary>
    ''' Points SMS_GATEWAY_URL at a listener on a free port of 127.0.0.1, and gives the method, path,
    ''' api-key header and body of the first request, which it answers with Reply.
    ''' </summary>
    Private Shared Function StartGateway() As Task(Of String())
        Dim probe = New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim listener = New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Environment.SetEnvironmentVariable("SMS_GATEWAY_URL", $"http://127.0.0.1:{port}/api/v2")
        Return Task.Run(Function()
                            Dim context = listener.GetContext()
                            Dim request = context.Request
                            Dim body = New StreamReader(request.InputStream).ReadToEnd()
                            Dim bytes = Text.Encoding.UTF8.GetBytes(Reply)
                            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                            context.Response.Close()
                            listener.Stop()
                            Return {request.HttpMethod, request.Url.AbsolutePath, request.Headers("api-key"), body}
                        End Function)
    End Function

    <Fact>
    Public Sub MainPrintsTheGatewayReply()
        Dim gateway = StartGateway()
        Dim output = New StringWriter()
        Console.SetOut(output)
        GetType(SMStoMessageService).Assembly.EntryPoint.Invoke(Nothing, {New String() {}})
        Assert.Equal(Reply, output.ToString().Trim())
    End Sub

    <Fact>
    Public Async Function SendAsyncPostsTheRequestAndReturnsTheReply() As Task
        Dim gateway = StartGateway()
        Dim request = New SingleMessageRequest() With {
            .Message = "Hello", .[To] = "+15550100000", .SenderId = "15550100001", .CallbackUrl = "https://example.com/hook"}
        Dim response = Await New SMStoMessageService().SendAsync("key-1", request)
        Dim received = Await gateway
        Dim body = JObject.Parse(received(3))
        Assert.Equal(Reply, response)
        Assert.Equal({"POST", "/api/v2/send_single_message", "key-1"}, received.Take(3))
        Assert.Equal({"Hello", "+15550100000", "15550100001", "https://example.com/hook"},
            {"message", "to", "sender_id", "callback_url"}.Select(Function(key) body.Value(Of String)(key)))
    End Function

    <Fact>
    Public Sub ResponseReadsTheGatewayReply()
        Dim response = JsonConvert.DeserializeObject(Of SingleMessageResponse)(Reply)
        Assert.Equal("Message accepted.", response.Message)
        Assert.True(response.Success)
        Assert.Equal("abc123", response.MessageId)
    End Sub

End Class
