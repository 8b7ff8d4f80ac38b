' Listens for UDP datagrams from any sender on nListenPort and decodes each one as UTF-8 into the
' public sReceivedMessage. DataReceived is raised only for longer datagrams. UdpIdleReceive blocks
' the calling thread while it waits.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class UdpReceiverClass

    Public Delegate Sub DataReceivedEventHandler()
    Public Event DataReceived As DataReceivedEventHandler

    Public sReceivedMessage As String
    Public bPause As Boolean = False
    Public nListenPort As Integer = 3520

    Public Sub UdpIdleReceive()

        Dim bDone As Boolean = False

        Dim udpClient As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

        Dim anyIP As New System.Net.IPEndPoint(IPAddress.Any, nListenPort)

        ' Shares the port with Broadcaster, which binds the same default port.
        udpClient.SetSocketOption(SocketOptionLevel.Socket,
           SocketOptionName.ReuseAddress, True)
        udpClient.EnableBroadcast = True
        udpClient.Bind(anyIP)

        sReceivedMessage = "" 'NO NETWORK INFO

        While bDone = False

            Dim length As Integer
            ' VB array bounds are inclusive, so this buffer holds 8101 bytes.
            Dim data(8100) As Byte

            ' ReceiveFrom overwrites anyIP with the sender's endpoint.
            length = udpClient.ReceiveFrom(data, 0, data.Length, SocketFlags.None, anyIP)

            Try
                sReceivedMessage = System.Text.Encoding.UTF8.GetString(data, 0, length)
            Catch ex As Exception
            End Try

            ' A 21-byte datagram raises the event. A 20-byte one still replaces sReceivedMessage
            ' but raises nothing.
            If length > 20 Then
                RaiseEvent DataReceived()
            End If

        End While

    End Sub

End Class
