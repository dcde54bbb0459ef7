Imports System.Collections.Specialized

Public Class ClientLicenseSettingsTests

    <Fact>
    Public Sub PropertiesKeepTheirRules()
        Dim license As ClientLicense = NewLicense()
        ' The localised text must differ from its resource name, which shows that the lookup found
        ' the resource.
        Dim invalid As String = MachineLicenseException.GetLocalizedString("InvalidParameter")
        Assert.NotEqual("InvalidParameter", invalid)

        license.LicenseServers = New String() {"http://127.0.0.1:1", "http://127.0.0.1:2/x/Activator.asmx"}
        ' A server URL with no path gets "/activator.asmx" appended, while a URL with a path is
        ' kept as given, case included.
        Assert.Equal(New String() {"http://127.0.0.1:1/activator.asmx", "http://127.0.0.1:2/x/Activator.asmx"}, license.LicenseServers)

        ' ArgumentException adds the parameter name on a new line, so only the first line is
        ' compared with the localised text.
        Assert.Equal(invalid, Assert.Throws(Of ArgumentException)(Sub() license.ApplicationName = "bad name").Message.Split(CChar(vbCr), CChar(vbLf))(0))
        ' A password that is too long and one containing a dash are both refused.
        Assert.Throws(Of ArgumentException)(Sub() license.ApplicationPassword = "far_too_long_password")
        Assert.Throws(Of ArgumentException)(Function() New ClientLicense("App", "bad-pass", PublicKey))

        ' An invalid identifier value is refused with BadSystemID, and the message names it as
        ' "Name:Value".
        Dim badId As MachineLicenseException = Assert.Throws(Of MachineLicenseException)(
            Sub() license.AdditionalSystemIdentifiers = New ISystemIdentifier() {New FixedIdentifier("Disk", "not valid!")})
        Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.BadSystemID, badId.ExceptionType)
        Assert.Contains("Disk:not valid!", badId.Message)

        Dim data As New StringDictionary
        data.Add("bad key", "value")
        ' A custom data key containing a space is refused with InvalidCustomData.
        Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData,
            Assert.Throws(Of MachineLicenseException)(Sub() license.CustomData = data).ExceptionType)

        ' Both 366 and -1 are outside the allowed demo length.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() license.DemoExpiration = 366)
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() license.DemoExpiration = -1)
    End Sub

    <Fact>
    Public Sub ResultDescriptionsComeFromTheErrorsResource()
        Dim license As ClientLicense = NewLicense()
        Assert.Equal("The license isn't valid for this system.", license.GetResultDescription(ValidationStatus.IncorrectSystem))
        Assert.Equal("The application hasn't been registered on the license server.", license.GetResultDescription(InstallErrorResults.NoSuchApplication))
    End Sub

    <Fact>
    Public Sub ServerDataRoundTripsOnlyWithItsKey()
        Dim license As ClientLicense = NewLicense()
        ' A fixed IV makes encryption repeatable, so the round trip depends only on the secret.
        Dim iv() As Byte = New Byte() {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16}
        Dim encrypted() As Byte = license.EncryptServerData("shared secret", iv, "customer=42;seats=5")
        Dim text As String = Convert.ToBase64String(encrypted)

        Assert.Equal("customer=42;seats=5", license.GetEncryptedServerData("shared secret", iv, text))
        ' A wrong secret gives Nothing rather than an exception.
        Assert.Null(license.GetEncryptedServerData("another secret", iv, text))
    End Sub

    <Fact>
    Public Sub SettingsComeFromTheCallersLicensingResource()
        ' Built from a licensing resource, named here, in the calling assembly. Every setting
        ' below comes from that resource, not from the constructor.
        Dim license As New ClientLicense("TestApp")
        Assert.Equal("ResourceApp", license.ApplicationName)
        Assert.Equal(30, license.DemoExpiration)
        Assert.Equal(PublicKey, license.PublicKey)
        Assert.Equal(New String() {"http://127.0.0.1:1/activator.asmx"}, license.LicenseServers)

        ' The password decoded from key b is the one a "D" runtime key is made with
        Dim key() As Byte = HashHelper.XorBytes(HashHelper.GetAsciiBytes("serial"), HashHelper.GetHashSubset("resPass1"))
        ' This is the same "D" runtime key form that LicenseValidator makes for an unsigned
        ' licence.
        Assert.True(license.VerifyRuntimeKey("D,serial," & Convert.ToBase64String(key)))

        ' A resource that doesn't exist gives NoResource, and the message names it.
        Dim missing As MachineLicenseException = Assert.Throws(Of MachineLicenseException)(Function() New ClientLicense("NoSuchResource"))
        Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.NoResource, missing.ExceptionType)
        Assert.Contains("NoSuchResource", missing.Message)
    End Sub

End Class
