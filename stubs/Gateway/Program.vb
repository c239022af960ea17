' Stand-in for the SMS gateway, which these machines can't reach. It listens on 127.0.0.1 for POST
' /api/v2/send_single_message, checks the api-key header against GATEWAY_API_KEY and the message,
' and appends each accepted message to outbox.txt, which stands for the phone network. Every reply
' is JSON with status 200, carrying a message, a success flag and a message id.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program
    ''' <summary>
    ''' Serves one request at a time on the port given as the first argument, or 5080, until stopped.
    ''' </summary>
    Sub Main(args As String())
        Dim port = If(args.Length > 0, args(0), "5080")
        Dim listener = New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/api/v2/send_single_message/")
        listener.Start()
        Console.WriteLine($"Gateway stand-in on http://127.0.0.1:{port}/api/v2")
        Do
            Dim context = listener.GetContext()
            Dim bytes = Text.Encoding.UTF8.GetBytes(Handle(context.Request))
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' Checks the key and the message and, when both hold, records the message under a new id.
    ''' </summary>
    Function Handle(request As HttpListenerRequest) As String
        Dim apiKey = Environment.GetEnvironmentVariable("GATEWAY_API_KEY")
        If request.HttpMethod <> "POST" Then Return Reply("Only POST is accepted.", False, Nothing)
        If String.IsNullOrEmpty(apiKey) OrElse request.Headers("api-key") <> apiKey Then
            Return Reply("Invalid api key.", False, Nothing)
        End If
        Dim body As JObject
        Try
            body = JObject.Parse(New StreamReader(request.InputStream).ReadToEnd())
        Catch ex As JsonReaderException
            Return Reply("The body is not a JSON object.", False, Nothing)
        End Try
        Dim message = body.Value(Of String)("message")
        Dim [to] = body.Value(Of String)("to")
        Dim senderId = body.Value(Of String)("sender_id")
        If Not Regex.IsMatch(If([to], ""), "^\+[0-9]+\z") Then Return Reply("to must be + and digits.", False, Nothing)
        If String.IsNullOrEmpty(message) Then Return Reply("message is empty.", False, Nothing)
        If String.IsNullOrEmpty(senderId) Then Return Reply("sender_id is empty.", False, Nothing)
        Dim id = Guid.NewGuid().ToString("N")
        Dim line = New With {.id = id, .to = [to], .sender_id = senderId,
            .callback_url = body.Value(Of String)("callback_url"), .message = message}
        File.AppendAllText("outbox.txt", JsonConvert.SerializeObject(line) & Environment.NewLine)
        Return Reply("Message accepted.", True, id)
    End Function

    ''' <summary>
    ''' Writes the gateway's JSON reply.
    ''' </summary>
    Function Reply(message As String, success As Boolean, messageId As String) As String
        Return JsonConvert.SerializeObject(New With {.message = message, .success = success, .message_id = messageId})
    End Function
End Module
