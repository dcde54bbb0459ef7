Namespace Global.Ralnorix.Dls

    ''' <summary>
    ''' Custom matching rules that an application registers with SystemMatch.RegisterMatchProcess
    ''' in place of the built-in ones.
    ''' </summary>
    Public Interface ISystemMatch
        Function CheckInstallationMatch(ByVal InstallationFingerprint As SystemIdentifierInfo(), ByVal CheckAgainst As SystemIdentifierInfo()) As Boolean
        Function CheckDemoMatch(ByVal InstallationFingerprint As SystemIdentifierInfo(), ByVal CheckAgainst As SystemIdentifierInfo()) As Boolean
    End Interface

End Namespace
