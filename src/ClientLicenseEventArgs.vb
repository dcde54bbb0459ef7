''' <summary>
''' Event data that stores the one InstallErrorResults value it is given.
''' </summary>
Public Class ClientLicenseEventArgs
    Inherits EventArgs

    Public InstallResults As InstallErrorResults

    Public Sub New(ByVal results As InstallErrorResults)
        MyBase.New()
        InstallResults = results
    End Sub

End Class
