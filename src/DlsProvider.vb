Imports System.Text
Imports System.Windows.Forms
Imports Ralnorix.Dls.Runtime


''' <summary>
''' The licensed instance must implement IDlsLicensedComponent, which supplies and verifies the
''' keys.
''' </summary>
Public Class DlsProvider
    Inherits System.ComponentModel.LicenseProvider

    Friend Shared _currentContext As System.ComponentModel.LicenseContext
    Friend Shared _licenseLock As StringBuilder = New StringBuilder

    Private m_Comp As IDlsLicensedComponent

    Public Overloads Overrides Function GetLicense(ByVal context As System.ComponentModel.LicenseContext, ByVal mytype As System.Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As System.ComponentModel.License
        Dim key As String

        'Instance must implement IDlsLicensedComponent
        If context Is Nothing OrElse Not TypeOf instance Is IDlsLicensedComponent Then
            If allowExceptions Then
                Throw New System.ComponentModel.LicenseException(mytype)
            Else
                Return Nothing
            End If
        End If

        m_Comp = CType(instance, IDlsLicensedComponent)

        ' At runtime a saved key is reused only if the component verifies it. An empty or
        ' rejected key falls through to ask the component for a new one.
        If context.UsageMode = System.ComponentModel.LicenseUsageMode.Runtime Then
            key = context.GetSavedLicenseKey(mytype, Nothing)

            'checking for an IDE License Key is an annoyance
            'when running sample code, or there may be an issue
            'during development. We'll verify the saved one, though.
            If Not (key = "") AndAlso m_Comp.VerifyLicenseKey(key) Then
                Return New DlsLicense(key)
            End If
        End If

        ' _currentContext is shared, so the lock stops concurrent calls from seeing each
        ' other's context while GetLicenseKey runs. It is cleared again straight after.
        SyncLock _licenseLock
            _currentContext = context
            key = m_Comp.GetLicenseKey(context.UsageMode)
            _currentContext = Nothing
        End SyncLock

        ' An empty key means no license. With allowExceptions False the caller gets Nothing
        ' instead of an exception.
        If Not key = "" Then
            'We won't verify the license key here if running outside the IDE
            'we'll give the benefit of the doubt, then check it later.
            context.SetSavedLicenseKey(mytype, key)
            Return New DlsLicense(key)
        End If

        If allowExceptions Then
            Throw New System.ComponentModel.LicenseException(mytype)
        End If

        Return Nothing
    End Function
End Class
