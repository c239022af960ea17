' Models the gateway's JSON reply, which has a message text, a success flag and a message id, each
' mapped to its snake_case key.
Imports Newtonsoft.Json

Namespace EvreRia.Messaging.Models.Single
Public Class SingleMessageResponse

    <JsonProperty("message")>
    Public ReadOnly Property Message As String

    <JsonProperty("success")>
    Public ReadOnly Property Success As Boolean

    <JsonProperty("message_id")>
    Public ReadOnly Property MessageId As String

End Class
End Namespace
