' Models the gateway's JSON reply, which has a message text, a success flag and a message id, each
' mapped to its snake_case key.
Imports Newtonsoft.Json

Namespace EvreRia.Messaging.Models.Single
Public Class SingleMessageResponse

    <JsonProperty("message")>
    Public Property Message As String

    <JsonProperty("success")>
    Public Property Success As Boolean

    <JsonProperty("message_id")>
    Public Property MessageId As String

End Class
End Namespace
