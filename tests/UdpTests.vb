Imports Xunit

''' <summary>
''' Sends with Broadcaster to a UdpReceiverClass on 127.0.0.1; each test on ports of its own.
''' </summary>
Public Class UdpTests

    ''' <summary>
    ''' Starts UdpIdleReceive on a background thread and waits until it has bound its port.
    ''' </summary>
    Private Shared Function StartReceiver(ByVal port As Integer, ByVal received As List(Of String)) As UdpReceiverClass
        Dim receiver As New UdpReceiverClass()
        receiver.nListenPort = port
        ' The handler runs when DataReceived is raised and copies whatever text sReceivedMessage
        ' holds at that moment.
        AddHandler receiver.DataReceived, Sub() received.Add(receiver.sReceivedMessage)
        Dim listener As New Threading.Thread(AddressOf receiver.UdpIdleReceive)
        listener.IsBackground = True
        listener.Start()
        ' The receiver sets sReceivedMessage once it has bound, so a non-Nothing value is the
        ' ready signal; without this wait, early datagrams could be sent before anyone listens.
        Assert.True(Threading.SpinWait.SpinUntil(Function() receiver.sReceivedMessage IsNot Nothing, 5000))
        Return receiver
    End Function

    ''' <summary>
    ''' Sends each message in turn through one Broadcaster from local port sourcePort and returns
    ''' the events it raised.
    ''' </summary>
    Private Shared Function Send(ByVal port As Integer, ByVal sourcePort As Integer, ByVal ParamArray msgs() As String) As String
        ' Each raised event appends its name and a space, so three successes give "MessageSent
        ' MessageSent MessageSent" once TrimEnd removes the last space.
        Dim outcome As String = ""
        Dim sender As New Broadcaster("127.0.0.1", port)
        sender.nListenPort = sourcePort
        AddHandler sender.MessageSent, Sub() outcome &= "MessageSent "
        AddHandler sender.MessageFailed, Sub() outcome &= "MessageFailed "
        For Each msg In msgs
            ' One Broadcaster is reused, so each message replaces BroadcastMessage before
            ' SendMessage.
            sender.BroadcastMessage = msg
            sender.SendMessage()
        Next
        Return outcome.TrimEnd()
    End Function

    <Fact>
    Public Sub MessagesArriveUnchangedOnAPortAbove32767()
        Dim received As New List(Of String)
        StartReceiver(40001, received)
        Dim messages() As String = {"first message, over twenty bytes",
                                    "a+b=c and 2+2=4, Ünïcödé façade naïve café",
                                    New String("x"c, 300)}
        Assert.Equal("MessageSent MessageSent MessageSent", Send(40001, 40002, messages))
        ' The datagrams arrive asynchronously, so wait until all three are collected before
        ' comparing order and content.
        Assert.True(Threading.SpinWait.SpinUntil(Function() received.Count = messages.Length, 5000))
        Assert.Equal(messages, received)
    End Sub

    <Fact>
    Public Sub MessageOfTwentyBytesOrFewerReplacesTextWithoutDataReceived()
        Dim received As New List(Of String)
        Dim receiver = StartReceiver(40011, received)
        ' This message is 20 ASCII bytes; waiting until the text changes proves it arrived.
        Send(40011, 40012, "twenty bytes exactly")
        Assert.True(Threading.SpinWait.SpinUntil(Function() receiver.sReceivedMessage = "twenty bytes exactly", 5000))
        Send(40011, 40012, "twenty-one bytes long")
        Assert.True(Threading.SpinWait.SpinUntil(Function() received.Count > 0, 5000))
        ' Only the 21-byte message is listed, which shows the 20-byte one changed the text but
        ' raised no DataReceived.
        Assert.Equal({"twenty-one bytes long"}, received)
    End Sub

    <Fact>
    Public Sub FailedSendRaisesMessageFailed()
        ' No datagram can reach port 0, so the single event must be MessageFailed.
        Assert.Equal("MessageFailed", Send(0, 40021, "to port 0, which takes no datagram"))
    End Sub

End Class
