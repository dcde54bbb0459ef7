Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestSupport
    ''' <summary>
    ''' The tests' application public key. Its private half was discarded when it was made.
    ''' </summary>
    Friend Const PublicKey As String = "<RSAKeyValue><Modulus>5DMpKwquytHO0RcyUaaxAhhDkLVMQTAm9aCracQ1imJmLzYHFP/FjFXyL/N0svxjMqN1fGEAycXhxz9rNgC2iUmmVDhAdS+PWOpFCvQJ6onuNaN6dJ7Pc7VeA3wyB2dczoEHY/yMa3qofPF8MTOYHozEnw5jEgDg6/Cva1uE+Fs=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
    Friend Const Password As String = "testPass1"

    ''' <summary>
    ''' A ClientLicense for a 30-day demo whose licence file is a new temporary path.
    ''' </summary>
    Friend Function NewLicense(Optional ByVal ApplicationName As String = "TestApp") As ClientLicense
        Dim license As New ClientLicense(ApplicationName, Password, PublicKey)
        license.LicenseFilePath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".dlsc")
        license.DemoExpiration = 30
        Return license
    End Function

    ''' <summary>
    ''' A free loopback port, found by binding port 0.
    ''' </summary>
    Friend Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    Friend Class FixedIdentifier
        Implements ISystemIdentifier

        Private ReadOnly m_Name As String
        Private ReadOnly m_Values() As String

        Public Sub New(ByVal Name As String, ByVal ParamArray Values() As String)
            m_Name = Name
            m_Values = Values
        End Sub

        Public ReadOnly Property Name() As String Implements ISystemIdentifier.Name
            Get
                Return m_Name
            End Get
        End Property

        Public ReadOnly Property Values() As String() Implements ISystemIdentifier.Values
            Get
                Return m_Values
            End Get
        End Property
    End Class
End Module
