' Bundles a TCP client, listener, stream, UDP client and remote endpoint as public fields of one
' object.
Imports System.Net.Sockets
Imports System.Net
Public Class StateObject
    Public MyTCPClient As TcpClient
    Public MyTCPListener As TcpListener
    Public myUDPClient As UdpClient
    Public myStream As NetworkStream
    Public RemoteIpEndPoint As IPEndPoint
End Class
