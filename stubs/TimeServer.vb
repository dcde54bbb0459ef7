' STAND-IN: an SNTP time server (RFC 4330) for the library's tests and example, since no time
' server can be reached here. It answers each request on 127.0.0.1 with this machine's clock.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class TimeServer
    Private Shared ReadOnly Epoch As New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)

    ''' <summary>
    ''' Answers on a background thread until the returned client is closed.
    ''' </summary>
    Public Shared Function Start(ByVal port As Integer) As UdpClient
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
        Dim worker As New Thread(Sub() Serve(udp))
        worker.IsBackground = True
        worker.Start()
        Return udp
    End Function

    Private Shared Sub Serve(ByVal udp As UdpClient)
        Do
            Dim remote As IPEndPoint = Nothing
            Dim request() As Byte
            Try
                request = udp.Receive(remote)
            Catch ex As SocketException
                Continue Do
            Catch ex As ObjectDisposedException
                Exit Sub
            End Try
            If request.Length < 48 OrElse (request(0) And 7) <> 3 Then Continue Do

            ' Mode 4 (server) in the request's version, stratum 1; the request's transmit time
            ' is the originate time, and the clock's time the receive and transmit times.
            Dim reply(47) As Byte
            reply(0) = CByte((request(0) And &H38) Or 4)
            reply(1) = 1
            Array.Copy(request, 40, reply, 24, 8)
            Dim since As TimeSpan = Date.UtcNow - Epoch
            Dim stamp As ULong = (CULng(since.Ticks \ TimeSpan.TicksPerSecond) << 32) Or _
                CULng((since.Ticks Mod TimeSpan.TicksPerSecond) * &H100000000L \ TimeSpan.TicksPerSecond)
            For i As Integer = 0 To 7
                reply(39 - i) = CByte((stamp >> (8 * i)) And &HFFUL)
                reply(47 - i) = reply(39 - i)
            Next
            udp.Send(reply, reply.Length, remote)
        Loop
    End Sub
End Class
