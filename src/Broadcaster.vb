' Sends one UTF-8 text datagram over UDP to a set address and port, and reports the outcome
' through the MessageSent and MessageFailed events. The constructors store the address, port and,
' optionally, the text. SendMessage then creates a socket and binds it to nListenPort on all local
' interfaces. It sends the text, raises one of the two events and closes the socket. With the
' two-argument constructor, BroadcastMessage must be set before SendMessage is called.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class Broadcaster

    Public Delegate Sub MessageSuccess()
    Public Event MessageSent As MessageSuccess

    Public Delegate Sub MessageFailure()
    Public Event MessageFailed As MessageFailure

    ''' <summary>
    ''' Local port that the sending socket binds to. UdpReceiverClass uses the same default of 3520.
    ''' </summary>
    Public nListenPort As Integer = 3520

    Private _NetIPAddress As String
    Property NetIPAddress() As String
        Get
            Return _NetIPAddress
        End Get
        Set(ByVal value As String)
            _NetIPAddress = value
        End Set
    End Property

    Private _Port As Integer
    Property Port() As Integer
        Get
            Return _Port
        End Get
        Set(ByVal value As Integer)
            _Port = value
        End Set
    End Property

    Private _BroadcastMessage As String
    Property BroadcastMessage() As String
        Get
            Return _BroadcastMessage
        End Get
        Set(ByVal value As String)
            _BroadcastMessage = value
        End Set
    End Property

    Dim myClient As Socket

    Dim _Info() As Byte

    Public Sub New(ByVal IP_Address As String, ByVal PortNumber As Integer, ByVal Msg As String)
        NetIPAddress = IP_Address
        Port = PortNumber
        BroadcastMessage = Msg
    End Sub

    Public Sub New(ByVal IP_Address As String, ByVal PortNumber As Integer)
        NetIPAddress = IP_Address
        Port = PortNumber
    End Sub

    Sub SendMessage()
        ' Each call opens a socket of its own, as the one before was closed.
        myClient = New Socket(AddressFamily.InterNetwork,
                         SocketType.Dgram, ProtocolType.Udp)
        Try
            ' ReuseAddress must be set before Bind, so that this socket can share its port with a
            ' receiver bound to the same port.
            myClient.SetSocketOption(SocketOptionLevel.Socket,
               SocketOptionName.ReuseAddress, True)
            myClient.SetSocketOption(SocketOptionLevel.Socket,
               SocketOptionName.Broadcast, True)

            Dim anyIP As New IPEndPoint(IPAddress.Any, nListenPort)
            myClient.Bind(anyIP)

            _Info = System.Text.Encoding.UTF8.GetBytes(BroadcastMessage)
            ' IPAddress.Parse throws FormatException on a malformed address. The inner Catch does
            ' not handle it, so it propagates and no event is raised.
            Dim groupEP As New IPEndPoint(IPAddress.Parse(NetIPAddress), Port)
            Dim broadcast As New System.Net.IPEndPoint(System.Net.IPAddress.Parse("255.255.255.255"), nListenPort)

            Try
                ' Only a SocketException from SendTo becomes MessageFailed. Any other failure
                ' propagates to the caller.
                myClient.SendTo(_Info, _Info.Length,
                         SocketFlags.None, groupEP)
                RaiseEvent MessageSent()
            Catch e As SocketException
                RaiseEvent MessageFailed()
            End Try
        Finally
            ' Closing in Finally frees the bound port even when Bind or Parse throws.
            myClient.Close()
        End Try
    End Sub

End Class
