''' <summary>
''' Listens on the given port, then sends each message to the given address and port.
''' Usage: dotnet run --project example -- ADDRESS PORT MESSAGE [MESSAGE ...]
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim port As Integer = Integer.Parse(args(1))
        Dim receiver As New UdpReceiverClass()
        receiver.nListenPort = port
        AddHandler receiver.DataReceived, Sub() Console.WriteLine("Received: " & receiver.sReceivedMessage)
        Dim listener As New Threading.Thread(AddressOf receiver.UdpIdleReceive)
        listener.IsBackground = True
        listener.Start()
        Threading.SpinWait.SpinUntil(Function() receiver.sReceivedMessage IsNot Nothing, 5000)

        For Each msg In args.Skip(2)
            Dim sender As New Broadcaster(args(0), port, msg)
            AddHandler sender.MessageSent, Sub() Console.WriteLine("MessageSent")
            AddHandler sender.MessageFailed, Sub() Console.WriteLine("MessageFailed")
            sender.SendMessage()
        Next
        Threading.Thread.Sleep(500)
    End Sub

End Module
