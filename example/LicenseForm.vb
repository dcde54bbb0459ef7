''' <summary>
''' What a licensed application does with the library: verify its licence on start, take an
''' install code, or start a demo. The first command-line argument, if any, is the licence server.
''' </summary>
Public Class LicenseForm
    Inherits Form

    ' The example's public key; its private half exists nowhere, so no licence server signs for it
    Private Const PublicKey As String = "<RSAKeyValue><Modulus>wugOswWRyu8oo+Bra3AKcXNOdLGGdcpwF/J4rzO0yJ39Ant+U5IHWQwDwAcFZqBzUT94RUC1pjOGZdmVwnGwZGaQRDjmrIzQjL63Nq/C+VfJdYsvpIUaiH4mXoeswEzm5yifZHFPBd+j6bTyKpeweGiIQB2AnygWiOndrY9FAsc=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    ''' <summary>
    ''' The one licence object that the code control, both buttons and the status line all share.
    ''' Its settings are made in the constructor before ShowVerified reads the stored licence.
    ''' </summary>
    Private ReadOnly m_License As New ClientLicense("ExampleApp", "examplePass1", PublicKey)
    Private WithEvents m_Code As New CodeEntryControl
    Private WithEvents m_Install As New Button With {.Text = "Install", .Location = New Point(10, 50), .AutoSize = True}
    Private WithEvents m_Demo As New Button With {.Text = "Try demo", .Location = New Point(110, 50), .AutoSize = True}
    Private ReadOnly m_Status As New Label With {.Location = New Point(10, 90), .Size = New Size(460, 60)}

    Public Sub New()
        Text = "Licensed example"
        ClientSize = New Size(480, 160)
        ' Demo length in days. The settings tests show that 366 and -1 throw
        ' ArgumentOutOfRangeException.
        m_License.DemoExpiration = 30
        Dim args() As String = Environment.GetCommandLineArgs()
        ' GetCommandLineArgs puts the program path in args(0), so args(1) is the first real
        ' argument. With no argument, LicenseServers keeps the licence's own setting.
        If args.Length > 1 Then m_License.LicenseServers = New String() {args(1)}
        ' Lets the control check a typed code against this licence. The control tests show that
        ' without a License, events come with ValidationChecked False.
        m_Code.License = m_License
        m_Code.Location = New Point(10, 10)
        Controls.AddRange(New Control() {m_Code, m_Install, m_Demo, m_Status})
        ' Verifying here fills the status line from the stored licence before any button is
        ' pressed.
        ShowVerified()
    End Sub

    Private Sub ShowVerified()
        Dim result As ValidationStatus = m_License.VerifyLicense(False)
        m_Status.Text = m_License.GetResultDescription(result)
        If m_License.DemoVersion Then m_Status.Text &= " Demo days remaining: " & m_License.DemoDaysRemaining
    End Sub

    Private Sub CodeEntered(ByVal sender As Object, ByVal e As CodeEntryEventArgs) Handles m_Code.LicenseCodeEntered
        ' ValidationChecked False means the control did not check the code against the licence, so
        ' IsValid is not consulted.
        If Not e.ValidationChecked Then
            m_Status.Text = "Enter the 26 characters of your install code."
        ElseIf e.IsValid Then
            m_Status.Text = "The install code is accepted: press Install."
        Else
            m_Status.Text = "The install code is not valid."
        End If
    End Sub

    Private Sub InstallClicked(ByVal sender As Object, ByVal e As EventArgs) Handles m_Install.Click
        ' With SyncAllowDeferred, the activation tests show that a server refusal still keeps the
        ' written licence, which later verifies as TempSuccess. So this text can report a server
        ' error while a licence was installed.
        m_Status.Text = m_License.GetResultDescription(m_License.InstallLicense(m_Code.InstallCode, InstallationModes.SyncAllowDeferred))
    End Sub

    Private Sub DemoClicked(ByVal sender As Object, ByVal e As EventArgs) Handles m_Demo.Click
        ' The install result is captured before ShowVerified overwrites m_Status.Text, then put in
        ' front of it, e.g. "<install result> <verify result> Demo days remaining: 30".
        Dim installed As String = m_License.GetResultDescription(m_License.InstallDemo(InstallationModes.SyncAllowDeferred))
        ShowVerified()
        m_Status.Text = installed & " " & m_Status.Text
    End Sub

    <STAThread>
    Public Shared Sub Main()
        ' Windows Forms needs the single-threaded apartment set by STAThread on Main.
        Application.Run(New LicenseForm)
    End Sub
End Class
