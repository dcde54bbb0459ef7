Imports System.Net
Imports System.Net.Sockets

Namespace Global.Ralnorix.Dls.Interfaces

    ''' <summary>
    ''' SNTP client (RFC 4330) over UDP. The server is the DLS_TIME_SERVER setting, "host" or
    ''' "host:port", else a public NTP host on port 123.
    ''' </summary>
    Friend Class NetworkTimeClient
        Private Const DefaultServer As String = "pool.ntp.org"
        Private Shared ReadOnly Epoch As New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        ''' <summary>
        ''' Sends one request and returns the server's transmit time as a UTC Date. Throws when no
        ''' answer to this request comes within WaitTime milliseconds.
        ''' </summary>
        Public Function GetNetworkTime(ByVal WaitTime As Integer) As Date
            Dim server As String = Environment.GetEnvironmentVariable("DLS_TIME_SERVER")
            If server = "" Then server = DefaultServer
            Dim parts() As String = server.Split(":"c)
            Dim port As Integer = 123
            If parts.Length > 1 Then port = Integer.Parse(parts(1))

            ' LI 0, version 4, mode 3 (client); the transmit time comes back as the originate time
            Dim request(47) As Byte
            request(0) = &H23
            Dim sent As TimeSpan = Date.UtcNow - Epoch
            Dim stamp As ULong = (CULng(sent.Ticks \ TimeSpan.TicksPerSecond) << 32) Or _
                CULng((sent.Ticks Mod TimeSpan.TicksPerSecond) * &H100000000L \ TimeSpan.TicksPerSecond)
            For i As Integer = 0 To 7
                request(47 - i) = CByte((stamp >> (8 * i)) And &HFFUL)
            Next

            ' The socket is not connected, so a port that refuses is only seen as the timeout
            Using udp As New UdpClient()
                udp.Client.ReceiveTimeout = WaitTime
                udp.Send(request, request.Length, parts(0), port)
                Dim remote As IPEndPoint = Nothing
                Dim reply() As Byte = udp.Receive(remote)
                If reply.Length < 48 OrElse (reply(0) And 7) <> 4 Then Throw New ProtocolViolationException("Not an SNTP server reply")
                For i As Integer = 0 To 7
                    If reply(24 + i) <> request(40 + i) Then Throw New ProtocolViolationException("SNTP reply to another request")
                Next

                stamp = 0
                For i As Integer = 40 To 47
                    stamp = (stamp << 8) Or reply(i)
                Next
                Return Epoch.AddTicks(CLng(stamp >> 32) * TimeSpan.TicksPerSecond + _
                    CLng(((stamp And &HFFFFFFFFUL) * TimeSpan.TicksPerSecond) >> 32))
            End Using
        End Function
    End Class

End Namespace
