' Carries the outgoing message, with each property mapped to the snake_case JSON key the gateway
' expects in the request body.
Imports Newtonsoft.Json

Namespace EvreRia.Messaging.Models.Single
Public Class SingleMessageRequest

    <JsonProperty("message")>
    Public Property Message As String

    ''' <summary>
    ''' To is bracketed because it is a Visual Basic keyword, and the JSON key stays "to".
    ''' </summary>
    <JsonProperty("to")>
    Public Property [To] As String

    <JsonProperty("sender_id")>
    Public Property SenderId As String

    <JsonProperty("callback_url")>
    Public Property CallbackUrl As String

End Class
End Namespace
