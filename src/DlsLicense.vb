''' <summary>
''' A license object that holds the runtime key from its constructor, returns it as LicenseKey, and
''' releases nothing when disposed.
''' </summary>
Public Class DlsLicense
    Inherits System.ComponentModel.License

    Private m_key As String

    Public Sub New(ByVal RuntimeKey As String)
        m_key = RuntimeKey
    End Sub

    Public Overrides ReadOnly Property LicenseKey() As String
        Get
            Return m_key
        End Get
    End Property

    Public Overrides Sub Dispose()
    End Sub

End Class
