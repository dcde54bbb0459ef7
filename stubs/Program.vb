' STAND-IN: starts the licence server and time server stand-ins for the tests and the example.
Imports System.Threading

''' <summary>
''' Starts the stand-ins named on the command line, each with its port on 127.0.0.1:
''' StandIns.exe time 12300 licence 18080
''' </summary>
Public Module Program
    Public Function Main(ByVal args() As String) As Integer
        If args.Length = 0 OrElse args.Length Mod 2 <> 0 Then
            Console.Error.WriteLine("usage: StandIns.exe [time PORT] [licence PORT]")
            Return 2
        End If
        For i As Integer = 0 To args.Length - 1 Step 2
            Dim port As Integer = Integer.Parse(args(i + 1))
            Select Case args(i)
                Case "time"
                    TimeServer.Start(port)
                Case "licence"
                    LicenseServer.Start(port)
                Case Else
                    Console.Error.WriteLine("unknown stand-in: " & args(i))
                    Return 2
            End Select
            Console.WriteLine("{0} stand-in listening on 127.0.0.1:{1}", args(i), port)
        Next
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function
End Module
