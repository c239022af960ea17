' Entry point that fills in a sample message request, sends it through SMStoMessageService and
' prints the gateway's raw reply to the console.
Imports System.Threading.Tasks
Imports System.Web
Imports Newtonsoft.Json
Imports EvreRia.EvreRia.Messaging.Models.[Single]
Imports EvreRia.EvreRia.Messaging.Services

Module Program
    ''' <summary>
    ''' Main is synchronous, so the async send runs inside Task.Run, and Task.WaitAll blocks until
    ''' it finishes. Without that wait the process could exit before the reply is printed. Any
    ''' exception from the send comes out of WaitAll as an AggregateException.
    ''' </summary>
    <STAThread>
    Sub Main(args As String())
        ' set the api key
        Const apiKey = "-YOUR-SECRET-API-KEY-"

        ' create the message request
        Dim singleMessageRequest = New SingleMessageRequest() With {
            .Message = "Testing SMStoMessage for my vb projects.",
                .[To] = "+15550100000", 'example: recipient number in international format
                .SenderId = "15550100001", 'example: sender number with or without a leading +
                .CallbackUrl = "https://www.example.com/webhook" 'example: Your custom webhook callback url
            }

        ' create the message service
        Dim messageService = New SMStoMessageService()

        ' wait for completion
        Task.WaitAll(Task.Run(Async Function()

                         ' send the message
                         Dim response = Await messageService.SendAsync(
                apiKey:= apiKey,
                request := singleMessageRequest
            )

                         ' output response
                         Console.WriteLine(response)

                     End Function))
    End Sub
End Module
