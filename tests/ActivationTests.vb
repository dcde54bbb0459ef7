Imports System.IO
Imports System.Threading

''' <summary>
''' xUnit creates an instance per test and disposes it afterwards, so each test gets its own licence
''' server on a fresh port. That server refuses every activation with NoSuchApplication.
''' </summary>
Public Class ActivationTests
    Implements IDisposable

    Private ReadOnly m_Port As Integer = FreePort()
    ''' <summary>
    ''' Fields initialise in order, so m_Port already holds the free port when the server starts on
    ''' it.
    ''' </summary>
    Private ReadOnly m_Server As Net.HttpListener = StandIns.LicenseServer.Start(m_Port)

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Server.Close()
    End Sub

    Private Function StandInLicense() As ClientLicense
        Dim license As ClientLicense = NewLicense()
        ' The URL has no path; the settings tests show "/activator.asmx" is appended to such a
        ' server.
        license.LicenseServers = New String() {"http://127.0.0.1:" & m_Port}
        Return license
    End Function

    ''' <summary>
    ''' Runs start, waits for DeferredInstallComplete and for the background thread, and gives
    ''' the event's result.
    ''' </summary>
    Private Shared Function CompletedInBackground(ByVal license As ClientLicense, ByVal start As Action) As InstallErrorResults
        ' Only a raised DeferredInstallComplete replaces this value, and the WaitOne assertion
        ' fails if none is raised.
        Dim result As InstallErrorResults = InstallErrorResults.NoOperationCalled
        Dim done As New ManualResetEvent(False)
        Dim handler As ClientLicense.DeferredInstallCompleteEventHandler =
            Sub(sender, e)
                result = e.InstallResults
                done.Set()
            End Sub
        AddHandler license.DeferredInstallComplete, handler
        start()
        ' InstallThread is read right after start, so Join waits for the thread that this call
        ' began, if any. This keeps the next call from overlapping it.
        Dim worker As Thread = license.InstallThread
        ' The assertion fails if the event does not arrive within 20 seconds.
        Assert.True(done.WaitOne(20000))
        If Not worker Is Nothing Then worker.Join()
        ' Removing the handler keeps later calls on the same licence from writing into this call's
        ' result and event.
        RemoveHandler license.DeferredInstallComplete, handler
        Return result
    End Function

    <Fact>
    Public Sub RequiredActivationRefusedByTheServerWritesNoLicence()
        Dim license As ClientLicense = StandInLicense()
        ' With SyncActivationRequired, a refusal leaves no licence file behind.
        Assert.Equal(InstallErrorResults.NoSuchApplication, license.InstallDemo(InstallationModes.SyncActivationRequired))
        Assert.False(File.Exists(license.LicenseFilePath))
    End Sub

    <Fact>
    Public Sub DeferredActivationRefusedByTheServerKeepsTheLicence()
        Dim license As ClientLicense = StandInLicense()
        ' With SyncAllowDeferred, the licence file stays after the refusal. Verifying it then
        ' gives TempSuccess, keeps the refusal in InstallError and marks the licence deferred.
        Assert.Equal(InstallErrorResults.NoSuchApplication, license.InstallDemo(InstallationModes.SyncAllowDeferred))
        Assert.True(File.Exists(license.LicenseFilePath))

        Assert.Equal(ValidationStatus.TempSuccess, license.VerifyLicense(False))
        Assert.Equal(InstallErrorResults.NoSuchApplication, license.InstallError)
        Assert.True(license.DeferredLicense)
    End Sub

    <Fact>
    Public Sub BackgroundActivationRaisesDeferredInstallComplete()
        Dim license As ClientLicense = StandInLicense()
        Dim started As InstallErrorResults
        ' AsyncAllowDeferred returns AsyncRequestStarted at once, and the server's refusal arrives
        ' only through DeferredInstallComplete.
        Assert.Equal(InstallErrorResults.NoSuchApplication, CompletedInBackground(license,
            Sub() started = license.InstallDemo(InstallationModes.AsyncAllowDeferred)))
        Assert.Equal(InstallErrorResults.AsyncRequestStarted, started)

        Dim verified As ValidationStatus
        ' VerifyLicense(True) on a deferred licence returns TempSuccess and retries activation in
        ' the background.
        Assert.Equal(InstallErrorResults.NoSuchApplication, CompletedInBackground(license,
            Sub() verified = license.VerifyLicense(True)))
        Assert.Equal(ValidationStatus.TempSuccess, verified)

        ' With no servers left, the background retry reports NoLicenseServers, and the licence
        ' still verifies as TempSuccess.
        license.LicenseServers = Nothing
        Assert.Equal(InstallErrorResults.NoLicenseServers, CompletedInBackground(license,
            Sub() verified = license.VerifyLicense(True)))
        Assert.Equal(ValidationStatus.TempSuccess, verified)
        Assert.Equal(ValidationStatus.TempSuccess, license.VerifyLicense(False))
    End Sub

    <Fact>
    Public Sub ServersThatDontListenAreSkipped()
        Dim license As ClientLicense = NewLicense()
        ' A fresh free port that nothing listens on. Activation moves past it to the next server,
        ' and with it alone the result is NoLicenseServers.
        Dim silent As String = "http://127.0.0.1:" & FreePort()
        license.LicenseServers = New String() {silent, "http://127.0.0.1:" & m_Port}
        Assert.Equal(InstallErrorResults.NoSuchApplication, license.InstallDemo(InstallationModes.SyncAllowDeferred))

        license.LicenseServers = New String() {silent}
        Assert.Equal(InstallErrorResults.NoLicenseServers, license.InstallDemo(InstallationModes.SyncAllowDeferred))
    End Sub

End Class
