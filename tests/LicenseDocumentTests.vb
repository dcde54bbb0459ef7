Imports System.Collections.Specialized
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml

Public Class LicenseDocumentTests

    ''' <summary>
    ''' Installing a demo is expected to return NoLicenseServers and still write the licence file,
    ''' which is loaded so callers can edit the XML and save it back.
    ''' </summary>
    Private Shared Function InstalledDemo(ByVal license As ClientLicense) As XmlDocument
        Assert.Equal(InstallErrorResults.NoLicenseServers, license.InstallDemo(InstallationModes.SyncAllowDeferred))
        Dim doc As New XmlDocument
        doc.Load(license.LicenseFilePath)
        Return doc
    End Function

    <Fact>
    Public Sub NoLicenseFileIsAnInvalidCertificate()
        Assert.Equal(ValidationStatus.InvalidCertificate, NewLicense().VerifyLicense(False))
    End Sub

    <Fact>
    Public Sub DemoInstallsAndVerifies()
        Dim license As ClientLicense = NewLicense()
        Dim data As New StringDictionary
        data.Add("Customer", "Acme")
        license.CustomData = data
        InstalledDemo(license)

        ' Clearing CustomData before verifying shows that verification restores it from the
        ' licence file, where the Customer entry was stored at install.
        license.CustomData = Nothing
        Assert.Equal(ValidationStatus.TempSuccess, license.VerifyLicense(False))
        Assert.True(license.DemoVersion)
        Assert.Equal(30, license.DemoDaysRemaining)
        Assert.Equal(InstallErrorResults.NoLicenseServers, license.InstallError)
        Assert.NotNull(New Guid(license.InstallationSerial))
        Assert.InRange(license.InstallationDate, Now.AddMinutes(-1), Now)
        ' The demo expires DemoExpiration days after installation, so with 30 set by NewLicense,
        ' an install now expires now plus 30 days.
        Assert.Equal(license.InstallationDate.AddDays(30), license.ExpirationDate)
        Assert.Equal("Acme", license.CustomData("Customer"))

        ' The runtime key starts with D, the installation serial and a comma, and VerifyRuntimeKey
        ' rejects it once the serial or the leading D changes.
        Assert.StartsWith("D," & license.InstallationSerial & ",", license.RuntimeKey)
        Assert.True(license.VerifyRuntimeKey(license.RuntimeKey))
        Assert.False(license.VerifyRuntimeKey(license.RuntimeKey.Replace("D," & license.InstallationSerial, "D," & Guid.NewGuid().ToString())))
        Assert.False(license.VerifyRuntimeKey("S," & license.InstallationSerial & ",AAAA"))
    End Sub

    <Fact>
    Public Sub DemoNeedsServersWhenActivationIsRequiredAndDays()
        Dim license As ClientLicense = NewLicense()
        ' SyncActivationRequired with no servers throws NoServers instead of deferring.
        Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.NoServers,
            Assert.Throws(Of MachineLicenseException)(Function() license.InstallDemo(InstallationModes.SyncActivationRequired)).ExceptionType)

        ' A zero-day demo is an invalid request, and no licence file may be created.
        license.DemoExpiration = 0
        Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.InvalidDemoRequest,
            Assert.Throws(Of MachineLicenseException)(Function() license.InstallDemo(InstallationModes.SyncAllowDeferred)).ExceptionType)
        Assert.False(File.Exists(license.LicenseFilePath))
    End Sub

    ''' <summary>
    ''' Nothing is included to show that a null code is refused like a malformed one instead of
    ''' throwing.
    ''' </summary>
    <Theory>
    <InlineData("AAAAA-BBBBB-CCCCC-DDDDD-EEEEE")>
    <InlineData("K7P2M-Q9W4X-HT3RB-N8V6C-ZJ5LD-8")>
    <InlineData(Nothing)>
    Public Sub InstallCodesThatFailTheCheckAreRefused(ByVal code As String)
        Dim license As ClientLicense = NewLicense()
        Assert.False(license.VerifyInstallationCode(code))
        Assert.Equal(InstallErrorResults.InvalidCode, license.InstallLicense(code, InstallationModes.SyncAllowDeferred))
        Assert.False(File.Exists(license.LicenseFilePath))
    End Sub

    <Fact>
    Public Sub AnotherMachinesLicenceIsRefusedUnlessARegisteredMatchAccepts()
        ' Both licences share the name MatchApp, so the match process registered for that name
        ' applies to the second, and only the disk identifier differs.
        Dim installer As ClientLicense = NewLicense("MatchApp")
        installer.AdditionalSystemIdentifiers = New ISystemIdentifier() {New FixedIdentifier("Disk", "AAA111")}
        InstalledDemo(installer)

        Dim other As ClientLicense = NewLicense("MatchApp")
        other.LicenseFilePath = installer.LicenseFilePath
        other.AdditionalSystemIdentifiers = New ISystemIdentifier() {New FixedIdentifier("Disk", "BBB222")}
        Assert.Equal(ValidationStatus.IncorrectSystem, other.VerifyLicense(False))

        ' With a match process that accepts everything registered for MatchApp, the differing
        ' fingerprint no longer makes verification fail.
        SystemMatch.RegisterMatchProcess("MatchApp", New AcceptAll)
        Assert.Equal(ValidationStatus.TempSuccess, other.VerifyLicense(False))
    End Sub

    Private Class AcceptAll
        Implements ISystemMatch

        Public Function CheckInstallationMatch(ByVal InstallationFingerprint() As SystemIdentifierInfo, ByVal CheckAgainst() As SystemIdentifierInfo) As Boolean Implements ISystemMatch.CheckInstallationMatch
            Return True
        End Function

        Public Function CheckDemoMatch(ByVal InstallationFingerprint() As SystemIdentifierInfo, ByVal CheckAgainst() As SystemIdentifierInfo) As Boolean Implements ISystemMatch.CheckDemoMatch
            Return True
        End Function
    End Class

    <Fact>
    Public Sub ExpiredDemoIsRefused()
        Dim license As ClientLicense = NewLicense()
        Dim doc As XmlDocument = InstalledDemo(license)
        ' The date is encoded with the application password so that it still decodes, and its
        ' value of a minute ago gives DemoExpired.
        doc.DocumentElement("ExpirationDate").InnerText = DateCodec.Encode(Now.AddMinutes(-1), Password)
        doc.Save(license.LicenseFilePath)

        Assert.Equal(ValidationStatus.DemoExpired, license.VerifyLicense(False))
        Assert.False(license.DemoVersion)
    End Sub

    <Fact>
    Public Sub LicencesChangedByHandAreRefused()
        Dim license As ClientLicense = NewLicense()
        Dim original As XmlDocument = InstalledDemo(license)

        ' Each change is applied to a fresh clone of the installed document, so edits never pile
        ' up between cases, and the result is saved over the licence file before verifying.
        Dim Verify = Function(change As Action(Of XmlElement)) As ValidationStatus
                         Dim doc As XmlDocument = CType(original.Clone(), XmlDocument)
                         change(doc.DocumentElement)
                         doc.Save(license.LicenseFilePath)
                         Return license.VerifyLicense(False)
                     End Function

        Assert.Equal(ValidationStatus.MissingOrIncorrectApplication, Verify(Sub(info) info("ApplicationName").InnerText = "OtherApp"))
        ' A date encoded with another password is reported the same way as a wrong application
        ' name.
        Assert.Equal(ValidationStatus.MissingOrIncorrectApplication, Verify(Sub(info) info("ExpirationDate").InnerText = DateCodec.Encode(Now.AddYears(5), "otherPass")))
        ' Altering a stored system identifier value makes the fingerprint differ from this
        ' machine's.
        Assert.Equal(ValidationStatus.IncorrectSystem, Verify(Sub(info) info("SystemIdentifiers").FirstChild.Attributes("Value").Value = "changed"))
        ' Without its expiration date the demo is a full licence, which has no install code
        Assert.Equal(ValidationStatus.MissingInstallKey, Verify(Sub(info) info.RemoveChild(info("ExpirationDate"))))
        ' Adding an InstallCode element does not change the outcome either.
        Assert.Equal(ValidationStatus.MissingInstallKey, Verify(
            Sub(info)
                info.RemoveChild(info("ExpirationDate"))
                info.AppendChild(info.OwnerDocument.CreateElement("InstallCode")).InnerText = "AAAAA-BBBBB-CCCCC-DDDDD-EEEEE-F"
            End Sub))
    End Sub

    <Fact>
    Public Sub LicenceSignedWithAnotherKeyIsRefused()
        Dim license As ClientLicense = NewLicense()
        Dim original As XmlDocument = InstalledDemo(license)

        ' An enveloping signature, as a licence server makes, but by a key of the test's own
        Dim signer As New SignedXml()
        ' A freshly made 1024-bit key is not the one behind PublicKey, so the signature cannot
        ' verify against the application key.
        signer.SigningKey = New RSACryptoServiceProvider(1024)
        Dim licence As New DataObject()
        licence.Data = original.DocumentElement.ChildNodes
        licence.Id = "License"
        signer.AddObject(licence)
        ' The reference points at the DataObject's Id, so the signed content is the licence
        ' elements held inside the signature itself.
        signer.AddReference(New Reference("#License"))
        signer.ComputeSignature()
        Dim signed As New XmlDocument
        signed.AppendChild(signed.ImportNode(signer.GetXml(), True))
        signed.Save(license.LicenseFilePath)

        Assert.Equal(ValidationStatus.SignatureVerificationError, license.VerifyLicense(False))
    End Sub

End Class
