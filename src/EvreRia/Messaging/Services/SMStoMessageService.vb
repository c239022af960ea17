' Sends one message as an HTTP POST to the gateway's send_single_message endpoint. The request
' object is serialized as the JSON body, and the API key goes in an api-key header. The reply is
' returned as raw text rather than as a parsed response object.
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports EvreRia.EvreRia.Messaging.Models.[Single]
Imports RestClient = RestSharp.RestClient
Imports RestRequest = RestSharp.RestRequest

Namespace EvreRia.Messaging.Services
Public Class SMStoMessageService

    ''' <summary>
    ''' A new RestClient is created on every call and the POST is awaited. The caller gets
    ''' response.Content unchanged and must parse it itself.
    ''' </summary>
    Public Async Function SendAsync(
        apiKey As String,
        request As SingleMessageRequest
    ) As Task(Of String)

        ' Compose url, on the SMS_GATEWAY_URL setting when it is set
        Dim url As String = String.Format(
            If(Environment.GetEnvironmentVariable("SMS_GATEWAY_URL"), "https://secure.evreria.com/api/v2") & "/{0}",
            "send_single_message"
        )

        ' Create client
        Using client = New RestClient(url)

        ' Create request
        Dim restRequest = New RestRequest()

        ' Add api key to the header
        restRequest.AddHeader("api-key", apiKey)

        ' Add the post body, serialized by Newtonsoft so that the JsonProperty names hold
        restRequest.AddJsonBody(JsonConvert.SerializeObject(request))

        ' Send the request and Wait for response
        Dim response = Await client.PostAsync(restRequest)

        ' Return response as string
        Return response.Content
        End Using

    End Function

End Class
End Namespace
