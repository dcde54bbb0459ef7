''' <summary>
''' Checks that internet time is read from the time server named in the DLS_TIME_SERVER environment
''' variable, which each test points at a loopback port. WithTimeServer sets that process-wide
''' variable around a test body, which relies on tests not running in parallel. A local UDP time
''' server is started when a reply is wanted and left absent when the wait should run out.
''' </summary>
Public Class InternetTimeTests

    ''' <summary>
    ''' The Finally restores the earlier value even when an assertion throws, and an earlier Nothing
    ''' removes the variable again.
    ''' </summary>
    Private Shared Sub WithTimeServer(ByVal port As Integer, ByVal body As Action)
        Dim before As String = Environment.GetEnvironmentVariable("DLS_TIME_SERVER")
        Environment.SetEnvironmentVariable("DLS_TIME_SERVER", "127.0.0.1:" & port)
        Try
            body()
        Finally
            Environment.SetEnvironmentVariable("DLS_TIME_SERVER", before)
        End Try
    End Sub

    <Fact>
    Public Sub InternetTimeComesFromTheTimeServer()
        Dim port As Integer = FreePort()
        Dim server As Net.Sockets.UdpClient = StandIns.TimeServer.Start(port)
        Try
            WithTimeServer(port,
                Sub()
                    Dim time As Date = NewLicense().GetInternetTime(2000)
                    Assert.Equal(DateTimeKind.Utc, time.Kind)
                    Assert.InRange(time, Date.UtcNow.AddSeconds(-5), Date.UtcNow.AddSeconds(5))
                End Sub)
        Finally
            server.Close()
        End Try
    End Sub

    <Fact>
    Public Sub NoTimeServerGivesNothingAfterTheWait()
        WithTimeServer(FreePort(),
            Sub()
                Dim watch As Stopwatch = Stopwatch.StartNew()
                Assert.Equal(Nothing, NewLicense().GetInternetTime(300))
                ' At least about 250 ms must pass, which shows the call waited out its 300 ms
                ' instead of failing at once.
                Assert.InRange(watch.ElapsedMilliseconds, 250, 3000)
            End Sub)
    End Sub

    <Fact>
    Public Sub DemoRequiringInternetNeedsTheTime()
        Dim license As ClientLicense = NewLicense()
        license.DemoRequireInternet = True
        Assert.Equal(InstallErrorResults.NoLicenseServers, license.InstallDemo(InstallationModes.SyncAllowDeferred))

        Dim port As Integer = FreePort()
        WithTimeServer(port, Sub() Assert.Equal(ValidationStatus.DemoNoInternetDate, license.VerifyLicense(False)))

        Dim server As Net.Sockets.UdpClient = StandIns.TimeServer.Start(port)
        Try
            WithTimeServer(port, Sub() Assert.Equal(ValidationStatus.TempSuccess, license.VerifyLicense(False)))
            Assert.Equal(30, license.DemoDaysRemaining)
        Finally
            server.Close()
        End Try
    End Sub

End Class
