Imports System.ComponentModel

Public Class DlsProviderTests

    ''' <summary>
    ''' LicenseManager.Validate reads this attribute to use DlsProvider for LicensedPart. The test
    ''' shows that the provider returns a DlsLicense carrying the key that GetLicenseKey gives.
    ''' </summary>
    <LicenseProvider(GetType(DlsProvider))>
    Private Class LicensedPart
        Implements IDlsLicensedComponent

        Public Key As String

        Public Function GetLicenseKey(ByVal usage As LicenseUsageMode) As String Implements IDlsLicensedComponent.GetLicenseKey
            Return Key
        End Function

        Public Function VerifyLicenseKey(ByVal RuntimeKey As String) As Boolean Implements IDlsLicensedComponent.VerifyLicenseKey
            Return RuntimeKey = Key
        End Function
    End Class

    <Fact>
    Public Sub ComponentGetsADlsLicenseWithItsKey()
        Dim part As New LicensedPart With {.Key = "D,serial,key"}
        Dim license As License = LicenseManager.Validate(GetType(LicensedPart), part)
        Assert.IsType(Of DlsLicense)(license)
        Assert.Equal("D,serial,key", license.LicenseKey)

        ' An empty key must fail validation, and LicenseManager.Validate reports that failure by
        ' throwing LicenseException.
        part.Key = ""
        Assert.Throws(Of LicenseException)(Function() LicenseManager.Validate(GetType(LicensedPart), part))
    End Sub

End Class
