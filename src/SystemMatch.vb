Imports System.Collections
Imports Ralnorix.Dls

''' <summary>
''' Used to create the matching functions required when checking for installations
''' </summary>
''' <remarks></remarks>
Public Class SystemMatch

    ''' <summary>
    ''' Registers a custom set of rules to check system installation matches
    ''' instead of the built-in rules. Not recommended to use, but available for
    ''' super-custom circumstances.
    ''' </summary>
    ''' <param name="ApplicationName">The application that will use the matching
    ''' function. The name must match exactly to the name provided during the
    ''' activation process. Please note that casing matters.
    ''' </param>
    ''' <param name="MatchFunctions">Your implementation of ISystemMatch</param>
    ''' <remarks>The name of the application used in the InstallCode method
    ''' of the code generation library code must exactly match the ApplicationName
    ''' used in this function. Note that casing is important.
    ''' There can be only one match function per application. 
    ''' </remarks>
    Public Shared Sub RegisterMatchProcess(ByVal ApplicationName As String, _
        ByVal MatchFunctions As ISystemMatch)

        ' Only one match object is kept per name, so a later registration replaces an earlier
        ' one. Keys are compared case-sensitively.
        SyncLock MatchFunctionTable.SyncRoot
            If MatchFunctionTable.Contains(ApplicationName) Then
                MatchFunctionTable.Remove(ApplicationName)
            End If
            MatchFunctionTable.Add(ApplicationName, MatchFunctions)
        End SyncLock

    End Sub

    ''' <summary>
    ''' The table is shared by all callers in the application domain.
    ''' </summary>
    Private Shared MatchFunctionTable As New Hashtable
    ''' <summary>
    ''' uses the registered installation matching function if the 
    ''' application has installed it or the built-in match.
    ''' </summary>
    ''' <param name="AppName">Name of the application matching</param>
    ''' <param name="InstallationFingerprint">An array of installation fingerprint data</param>
    ''' <param name="CheckAgainst">An array of installation data to verify against</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function CheckInstallationMatch(ByVal AppName As String, _
        ByVal InstallationFingerprint As SystemIdentifierInfo(), _
        ByVal CheckAgainst As SystemIdentifierInfo()) As Boolean

        'Check to see if the application has registered a specific matching function
        SyncLock MatchFunctionTable.SyncRoot
            ' Lookup order is the application's own entry, then an entry named "default", then
            ' the built-in rule. Registering "default" changes the check for every application
            ' without its own entry.
            If MatchFunctionTable.Contains(AppName) Then
                Dim sm As ISystemMatch = DirectCast(MatchFunctionTable.Item(AppName), ISystemMatch)
                ' The custom match runs while the lock is held, so a slow match delays every
                ' other check and registration.
                Return sm.CheckInstallationMatch(InstallationFingerprint, CheckAgainst)
            ElseIf MatchFunctionTable.Contains("default") Then
                Dim sm As ISystemMatch = DirectCast(MatchFunctionTable.Item("default"), ISystemMatch)
                Return sm.CheckInstallationMatch(InstallationFingerprint, CheckAgainst)
            End If
        End SyncLock

        'Built-in match: any common value is enough
        For Each idOne As SystemIdentifierInfo In InstallationFingerprint
            For Each idTwo As SystemIdentifierInfo In CheckAgainst
                If idOne.Equals(idTwo) Then
                    Return True
                End If
            Next idTwo
        Next idOne
        'No values matched
        Return False

    End Function

    ''' <summary>
    ''' Uses the registered demo matching function if the application has
    ''' installed it or the built-in match.
    ''' </summary>
    ''' <param name="AppName">Name of the application matching</param>
    ''' <param name="InstallationFingerprint">An array of fingerprint data provided by the client</param>
    ''' <param name="CheckAgainst">An array of system information available on the client for possible
    ''' match.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function CheckDemoMatch(ByVal AppName As String, _
        ByVal InstallationFingerprint As SystemIdentifierInfo(), _
        ByVal CheckAgainst As SystemIdentifierInfo()) As Boolean

        'Check to see if the application has registered a specific matching function
        SyncLock MatchFunctionTable.SyncRoot
            If MatchFunctionTable.Contains(AppName) Then
                Dim sm As ISystemMatch = DirectCast(MatchFunctionTable.Item(AppName), ISystemMatch)
                Return sm.CheckDemoMatch(InstallationFingerprint, CheckAgainst)
            ElseIf MatchFunctionTable.Contains("default") Then
                Dim sm As ISystemMatch = DirectCast(MatchFunctionTable.Item("default"), ISystemMatch)
                Return sm.CheckDemoMatch(InstallationFingerprint, CheckAgainst)
            End If
        End SyncLock

        Dim bFoundMatch As Boolean = False

        'Check that all the ids found on the machine are contained in  the checkAgainst-list
        For Each idOne As SystemIdentifierInfo In InstallationFingerprint
            For Each idTwo As SystemIdentifierInfo In CheckAgainst
                If idOne.Equals(idTwo) Then
                    bFoundMatch = True
                    Exit For
                End If
            Next idTwo

            If Not bFoundMatch Then
                Return False
            End If

            ' The flag is reset so that each fingerprint entry needs its own match.
            bFoundMatch = False
        Next idOne

        Return True

    End Function


End Class
