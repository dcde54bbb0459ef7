Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Drawing
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Win32
Imports System.Text
Imports System.Xml
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions
Imports Ralnorix.Dls.Interfaces
Imports System.Resources
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Component that checks, installs and activates a machine license. VerifyLicense reads the license
''' file into m_X509Cert and checks it with a LicenseValidator. InstallLicense and InstallDemo build
''' a new certificate and, depending on the installation mode, save it locally and/or send it to the
''' license servers. Server activation always goes through DoDeferredCheckSync, either directly or
''' on a background thread started by DoDeferredCheck. While that thread runs, m_AsyncInProgress
''' makes setters and entry points throw. The outcome is reported through m_Result, the status flags
''' and the DeferredInstallComplete event.
''' </summary>
<ToolboxBitmap(GetType(System.Drawing.Bitmap))> _
        Public Class ClientLicense
    Inherits System.ComponentModel.Component

    ''' <summary>
    ''' Signature of DeferredInstallComplete, which is raised from DoDeferredCheckSync's Finally
    ''' block only when the check was started by DoDeferredCheck; the event args carry the final
    ''' m_Result.
    ''' </summary>
    Public Delegate Sub DeferredInstallCompleteEventHandler(ByVal Sender As Object, ByVal e As ClientLicenseEventArgs)

    '----------------------------------------------------------------------------------------------
    '----------------Properties
    '----------------------------------------------------------------------------------------------
    'All public properties properties must have a declaration as a Field with a default value.
    'This allows for independence of instance variables and properties.
    'CAUTION! These variables should never be directly referenced. Always reference the public property.
    Private m_LicenseServers() As String
    ''' <summary>
    ''' Filled by the three-argument constructor, the ApplicationName setter or resource entry "d".
    ''' VerifyLicense, InstallLicense and InstallDemo throw NoApplication when this, the password or
    ''' the public key is empty.
    ''' </summary>
    Private m_ApplicationName As String
    ''' <summary>
    ''' Either checked as 1 to 12 word characters, or derived in LoadResource from resource entry
    ''' "b" and the application name.
    ''' </summary>
    Private m_ApplicationPassword As String
    ''' <summary>
    ''' Demo length in days, kept in 0..365 by the setter; 0 makes InstallDemo throw
    ''' InvalidDemoRequest.
    ''' </summary>
    Private m_DemoExpiration As Integer
    ''' <summary>
    ''' Cache for the LicenseFilePath getter; set back to Nothing whenever the application name
    ''' changes, so the next read locates the file again for the new name.
    ''' </summary>
    Private m_LicenseFilePath As String
    ''' <summary>
    ''' The license document currently in play: loaded from disk by LoadCert, built by
    ''' CreateX509Certificate during installs, or replaced by SaveX509Document after a server
    ''' returns a signed copy. DoDeferredCheckSync encrypts and sends this document.
    ''' </summary>
    Private m_X509Cert As XmlDocument
    ''' <summary>
    ''' Extra identifiers handed to every LicenseValidator this class creates; the setter checks
    ''' every name and value before storing the array.
    ''' </summary>
    Private m_SystemIdentifiers() As ISystemIdentifier
    ''' <summary>
    ''' Given to each validator before checking, then replaced in VerifyLicense by whatever the
    ''' validator returns, even when validation fails.
    ''' </summary>
    Private m_CustomData As StringDictionary
    Private m_PublicKey As String

    ''' <summary>
    ''' True from just before the background thread starts until DoDeferredCheckSync's Finally block
    ''' clears it; while true, the setters and the public install and verify methods throw
    ''' AsyncInProgress.
    ''' </summary>
    Private m_AsyncInProgress As Boolean
    ''' <summary>
    ''' Set to True by InstallDemo and to False by InstallLicense.
    ''' </summary>
    Private m_bDemoLicense As Boolean

    ''' <summary>
    ''' Thread created by DoDeferredCheck; DoDeferredCheckAsync sets it back to Nothing when it
    ''' finishes, so InstallThread returns Nothing once activation is done.
    ''' </summary>
    Private m_DeferredCheckInBackground As Thread
    ''' <summary>
    ''' Set by the ResourceName setter after a resource loads. From then on the ApplicationName,
    ''' PublicKey, ApplicationPassword and DemoExpiration setters, and a Nothing assignment to
    ''' LicenseServers, return without changing the values the resource supplied.
    ''' </summary>
    Private m_bLicenseResource As Boolean

    ''' <summary>
    ''' Copied into ActivationCaller.Timeout for every server request in DoDeferredCheckSync.
    ''' </summary>
    Private m_timeout As Integer
    Private m_ResourceName As String
    ''' <summary>
    ''' One-shot flag read and reset at the start of each DoDeferredCheckSync. It is set only by
    ''' install paths that saved the certificate locally before activation. When it is set, a server
    ''' rejection deletes that local file.
    ''' </summary>
    Private m_bInstallDeferred As Boolean
    Private m_InstallDate As Date
    Private m_ExpirationDate As Date

    ''' <summary>
    ''' Passed as the last argument of LicenseValidator.Validate in VerifyLicense.
    ''' </summary>
    Private m_bDemoRequireInternet As Boolean

    ''' <summary>
    ''' Applied by every constructor and used as the designer default for ServerTimeout.
    ''' </summary>
    Private Const DEFAULT_TIMEOUT As Integer = 7500
    ''' <summary>
    ''' Resource name CheckDebuggerLicense uses to build the shared instance that checks this
    ''' component's own license.
    ''' </summary>
    Friend Const ProductIdentifier As String = "DLS10Client"

    ''' <summary>
    ''' Specifies whether demos require an internet connection for date time validation.
    ''' </summary>
    ''' <remarks>The default value is false to ensure a good enduser experience. When true,
    ''' demos will be disabled whenever internet access isn't available. </remarks>
    <CategoryAttribute("Licensing"), _
     DescriptionAttribute("Specifies whether demos require an internet connection for date time validation."), _
     DefaultValue(False)> _
    Public Property DemoRequireInternet() As Boolean
        Get
            Return m_bDemoRequireInternet
        End Get
        Set(ByVal Value As Boolean)
            m_bDemoRequireInternet = Value
        End Set
    End Property

    '-----------------------------------------------------------------------------------------
    '-----------------Events
    '-----------------------------------------------------------------------------------------

    'Event Declarations


    Public Event DeferredInstallComplete As DeferredInstallCompleteEventHandler

    '-----------------------------------------------------------------------------------------
    '------------------Property Variable Reference Declarations
    '------------------Caution, do not use the following variables to refer to the component
    '------------------property values. Use the public properties.
    '-----------------------------------------------------------------------------------------
    Private m_bDemoVersion As Boolean
    ''' <summary>
    ''' Set by VerifyLicense for a valid non-demo certificate; cleared by InitInstallState at the
    ''' start of every verify or install call.
    ''' </summary>
    Private m_bLicensed As Boolean
    ''' <summary>
    ''' True while the certificate is accepted but not yet signed by a server. DoDeferredCheckSync
    ''' clears it once a server-returned certificate is saved, and DeleteX509Document clears it too.
    ''' </summary>
    Private m_bDeferredLicense As Boolean
    ''' <summary>
    ''' Last outcome of an install or activation. Starts each call as NoOperationCalled and may be
    ''' lowered to CertSaveError by SaveX509Document.
    ''' </summary>
    Private m_Result As InstallErrorResults

    '-----------------------------------------------------------------------------------------
    '------------------Helper Variable References
    '-----------------------------------------------------------------------------------------
    Private m_bSkipGetLicense As Boolean

    ''' <summary>
    ''' Demo days left, copied from the certificate by VerifyLicense only; InitInstallState does not
    ''' reset it.
    ''' </summary>
    Private m_LicOnDemand As Integer
    Private m_strAppSerialNumber As String
    Private m_strRunTimeKey As String

    ''' <summary>
    ''' Shared across all instances, so CheckDebuggerLicense verifies once per process. Later calls
    ''' reuse g_bLicenseValid and rethrow the stored g_ErrorMessage.
    ''' </summary>
    Private Shared g_ExecLicense As ClientLicense
    Private Shared g_bCheckedLicense As Boolean
    Private Shared g_bLicenseValid As Boolean
    Private Shared g_ErrorMessage As String

    ''' <summary>
    ''' WinINet connection-state query declared for platform invoke; it returns connection flags
    ''' through lpdwFlags and the connection name into the StringBuilder.
    ''' </summary>
    Friend Declare Ansi Function InternetGetConnectedStateEx Lib "wininet.dll" (ByRef lpdwFlags As Integer, ByVal lpszConnectionName As StringBuilder, ByVal dwNameLen As Integer, ByVal dwReserved As Integer) As Boolean

    ''' <summary>
    ''' Matches a whole string of one or more word characters. For example "My_App2" passes while
    ''' "My App" or "" fails. Used for application names, passwords and custom data keys.
    ''' </summary>
    Friend Shared _nameValidator As Regex = New Regex("^\w+$")

    '------- Windows Designer Generated Code for Standard Dev Dispose Methods --------
    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        ' Runs the parameterless constructor first (Initialize and InitializeComponent); the
        ' Initialize call that follows simply sets the timeout again.
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)
        Initialize()
    End Sub

    Public Sub New()
        MyBase.New()

        Initialize()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Only managed disposal is done here; no unmanaged state is released.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    '------ Windows Designer Generated Code for Standard Dev Dispose Methods END ---------

    'Required by the Windows.Forms component designer
    Private components As System.ComponentModel.IContainer

    'Component initializer code; use method name EndInit with Container like object. 
    '(see control initializer for more information).
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        'No code required
    End Sub

    ''' <summary>
    ''' Shared setup for the designer constructors: only the server timeout has a non-default
    ''' starting value.
    ''' </summary>
    Private Sub Initialize()
        m_timeout = DEFAULT_TIMEOUT
    End Sub

    ''' <summary>
    ''' Constructor for fully explicit settings. It rejects an application name that is empty, over
    ''' 50 characters or not all word characters. It applies the same rule to a password longer than
    ''' 12 characters and rejects an empty public key. For example, ApplicationName "Tool 2" throws
    ''' because of the space.
    ''' </summary>
    Sub New(ByVal ApplicationName As String, ByVal Password As String, ByVal PublicKey As String)
        m_timeout = DEFAULT_TIMEOUT
        If ApplicationName = "" OrElse Not _nameValidator.IsMatch(ApplicationName) OrElse ApplicationName.Length > 50 Then
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "ApplicationName")
        End If

        If Password = "" OrElse Not _nameValidator.IsMatch(Password) OrElse Password.Length > 12 Then
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "Password")
        End If

        If PublicKey = "" Then
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "PublicKey")
        End If

        m_ApplicationName = ApplicationName
        m_ApplicationPassword = Password
        m_PublicKey = PublicKey
    End Sub

    ''' <summary>
    ''' GetCallingAssembly here is the assembly whose code called this constructor, so the resource
    ''' is searched there. Unlike the ResourceName setter, this path does not set
    ''' m_bLicenseResource, so later property sets still take effect.
    ''' </summary>
    Public Sub New(ByVal ResourceName As String)
        m_timeout = DEFAULT_TIMEOUT
        LoadResource(System.Reflection.Assembly.GetCallingAssembly, ResourceName)
    End Sub

    '----------------------------------------------------------------------------------------------
    '----------------Properties
    '----------------------------------------------------------------------------------------------

    '------------------------------------------------------------
    '------------Licensing Properties
    '------------------------------------------------------------

    <DescriptionAttribute("URL of license servers to use"), _
     CategoryAttribute("Licensing")> Public Property LicenseServers() As String()
        Get
            Return m_LicenseServers
        End Get
        Set(ByVal Value As String())
            ' Nothing is ignored only once a resource has been loaded; otherwise Nothing clears
            ' the server list.
            If m_bLicenseResource AndAlso Value Is Nothing Then
                'special case only set by the resource loader
                Exit Property
            End If

            If m_AsyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

            If Not Value Is Nothing Then
                Dim I As Integer
                For I = 0 To Value.Length - 1
                    Dim strCur As String = Value(I)
                    If Not strCur.ToLower.EndsWith("activator.asmx") Then
                        If Not strCur.EndsWith("/") Then
                            strCur = strCur & "/"
                        End If
                        strCur = strCur & "activator.asmx"
                        Value(I) = strCur
                    End If
                Next
            End If


            m_LicenseServers = Value
        End Set
    End Property

    <DescriptionAttribute("Timeout to use when contacting licensing servers"), _
     CategoryAttribute("Licensing"), _
     DefaultValue(DEFAULT_TIMEOUT)> Property ServerTimeout() As Integer
        Get
            Return m_timeout
        End Get
        Set(ByVal Value As Integer)
            If m_AsyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            m_timeout = Value
        End Set
    End Property

    <DescriptionAttribute("Identifies the application or component being licensed"), _
         CategoryAttribute("Licensing")> Public Property ApplicationName() As String
        Get
            Return m_ApplicationName
        End Get
        Set(ByVal Value As String)
            ' After a resource load the name is fixed. An empty value is ignored and keeps the old
            ' name. A valid new name clears the cached license path so it is located again.
            If m_bLicenseResource Then
                'special case only set by the resource loader
                Exit Property
            End If

            If m_AsyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

            If Value = "" Then Exit Property
            If Not _nameValidator.IsMatch(Value) OrElse Value.Length > 50 Then
                Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "ApplicationName")
            End If
            m_ApplicationName = Value
            m_LicenseFilePath = Nothing
        End Set
    End Property

    <DescriptionAttribute("Identifies the name of the resource file containing licensing information"), _
                    CategoryAttribute("Licensing")> Public Property ResourceName() As String
        Get
            Return m_ResourceName
        End Get
        Set(ByVal Value As String)
            ' Storing the name at design time does nothing else. At run time the resource is read
            ' from the assembly that called this setter, and the resource lock is set only after a
            ' successful load, because LoadResource writes the fields directly.
            If m_AsyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            m_ResourceName = Value
            If DesignMode = False Then
                LoadResource(System.Reflection.Assembly.GetCallingAssembly, m_ResourceName)
                m_bLicenseResource = True
            End If
        End Set
    End Property


    <DescriptionAttribute("Specifies the public key for the licenesed application"), _
         CategoryAttribute("Licensing")> Public Property PublicKey() As String
        Get
            Return m_PublicKey
        End Get
        Set(ByVal Value As String)
            ' No format check is applied here, unlike the constructor, which rejects an empty key.
            If m_bLicenseResource Then
                'special case only set by the resource loader
                Exit Property
            End If

            If m_AsyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

            m_PublicKey = Value
        End Set
    End Property

    Public WriteOnly Property ApplicationPassword() As String
        Set(ByVal Value As String)
            If m_AsyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            ' Validation runs before the resource check, so an invalid password throws even when a
            ' loaded resource would have made the assignment a no-op.
            If Value = "" OrElse Not _nameValidator.IsMatch(Value) OrElse Value.Length > 12 Then
                Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "PasswordString")
            End If
            If m_bLicenseResource Then
                'special case only set by the resource loader
                Exit Property
            End If

            m_ApplicationPassword = Value
        End Set
    End Property

    <DescriptionAttribute("The number of days a demo installation is valid. Zero for no demo support"), _
         CategoryAttribute("Licensing"), _
         DefaultValue(0)> Public Property DemoExpiration() As Integer
        Get
            Return m_DemoExpiration
        End Get
        Set(ByVal Value As Integer)
            If m_bLicenseResource Then
                'special case only set by the resource loader
                Exit Property
            End If

            If m_AsyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

            ' Accepts 0 to 365 days; 0 disables demos.
            If Value < 0 Or Value > 365 Then Throw New ArgumentOutOfRangeException("Days")
            m_DemoExpiration = Value
        End Set
    End Property

    <Browsable(False), _
         DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public Property LicenseFilePath() As String
        Get
            ' Resolved lazily from the application name on first read. Without a name this throws
            ' NoApplication rather than returning Nothing.
            If m_LicenseFilePath Is Nothing Then
                If m_ApplicationName = "" Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
                End If
                m_LicenseFilePath = CallerAssemblyLocator.LocateLicenseFile(m_ApplicationName)
            End If
            Return m_LicenseFilePath
        End Get
        Set(ByVal Value As String)
            If m_AsyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

            ' Rejects an empty path or one containing characters from Path.InvalidPathChars; the
            ' file itself need not exist.
            If Value = "" OrElse Value.IndexOfAny(Path.InvalidPathChars) >= 0 Then
                Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "LicenseFilePath")
            End If

            m_LicenseFilePath = Value
        End Set
    End Property

    <Browsable(False), _
         DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AdditionalSystemIdentifiers() As ISystemIdentifier()
        Get
            Return m_SystemIdentifiers
        End Get
        Set(ByVal Value As ISystemIdentifier())
            ' Names and values may use word characters plus "/", "=" and "+". Names must be 1 to
            ' 50 characters and values 1 to 64. The thrown BadSystemID carries either the name or
            ' "name:value", so "Disk:a b" fails on the space in the value. A Nothing array fails
            ' in the For Each with NullReferenceException.
            Dim IdentifierName As Regex = New Regex("^(\w|[/=\+])+$")

            If m_AsyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

            For Each cur As ISystemIdentifier In Value
                If cur.Name = "" OrElse cur.Name.Length > 50 OrElse Not IdentifierName.IsMatch(cur.Name) Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.BadSystemID, New String() {cur.Name})
                End If

                For Each sValue As String In cur.Values
                    If sValue = "" OrElse sValue.Length > 64 OrElse Not IdentifierName.IsMatch(sValue) Then
                        Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.BadSystemID, New String() {cur.Name & ":" & sValue})
                    End If
                Next
            Next

            m_SystemIdentifiers = Value
        End Set
    End Property

    <Browsable(False)> Public Property CustomData() As System.Collections.Specialized.StringDictionary
        Get
            Return m_CustomData
        End Get
        Set(ByVal Value As System.Collections.Specialized.StringDictionary)
            If m_AsyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            Dim sKey As String

            ' Nothing is accepted and clears the data. Otherwise keys must be word characters of
            ' at most 64 characters, and values 1 to 255 characters. Because StringDictionary
            ' stores keys in lower case, keys read back lower-cased.
            If Value Is Nothing Then
                m_CustomData = Value
                Exit Property
            End If

            For Each sKey In Value.Keys
                If sKey.Length > 64 Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)
                End If

                If Not _nameValidator.IsMatch(sKey) Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)
                End If

                If Value(sKey).Length > 255 OrElse Value(sKey).Length = 0 Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)
                End If
            Next
            m_CustomData = Value
        End Set
    End Property

    '------------------------------------------------------------
    '------------Licensing Read-Only Properties
    '------------------------------------------------------------

    <Browsable(False)> Public ReadOnly Property DemoVersion() As Boolean
        Get
            Return m_bDemoVersion
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property Licensed() As Boolean
        Get
            Return m_bLicensed
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property DeferredLicense() As Boolean
        Get
            Return m_bDeferredLicense
        End Get
    End Property

    '--------------------------------------------------------------------------------------------------
    'Installation Status Properties - These properties provide details of installation failure and success
    '-------------------------------------------------------------------------------------------------

    <Browsable(False)> Public ReadOnly Property InstallError() As InstallErrorResults
        Get
            Return m_Result
        End Get
    End Property

    ''' <summary>
    ''' Non-Nothing only while a background activation thread exists; it does not reveal the result,
    ''' which arrives through DeferredInstallComplete or InstallError.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property InstallThread() As Thread
        Get
            Return m_DeferredCheckInBackground
        End Get
    End Property

    ''' <summary>
    ''' Stale until VerifyLicense next succeeds on a demo, because the install methods and
    ''' InitInstallState leave it alone.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property DemoDaysRemaining() As Integer
        Get
            Return m_LicOnDemand
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property InstallationSerial() As String
        Get
            Return m_strAppSerialNumber
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property InstallationDate() As Date
        Get
            Return m_InstallDate
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property ExpirationDate() As Date
        Get
            Return m_ExpirationDate
        End Get
    End Property

    '----------------------------------------------------------------------------------------------
    '----------------Public Methods
    '----------------------------------------------------------------------------------------------

    Public Function VerifyLicense(ByVal DeferredCheckInBackground As Boolean) As ValidationStatus
        ' Status flags are cleared first, so Licensed, DemoVersion and DeferredLicense describe
        ' only this call's result.
        InitInstallState()

        If m_AsyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

        If m_ApplicationName = "" OrElse m_ApplicationPassword = "" OrElse m_PublicKey = "" Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        '------ Load the license certificate from the license file.
        LoadCert()
        ' A missing or unreadable license file is reported as InvalidCertificate without
        ' contacting any server.
        If m_X509Cert Is Nothing Then Return ValidationStatus.InvalidCertificate

        ' No license key is given because an existing certificate is being checked, not a new
        ' code.
        Dim certificate As LicenseValidator = New LicenseValidator(Nothing, m_ApplicationName, m_ApplicationPassword)
        certificate.AddSystemIdentifiers(m_SystemIdentifiers)
        certificate.CustomData = m_CustomData

        ' The False argument and DemoRequireInternet are forwarded as given; the result is read
        ' from certificate.Status below.
        certificate.Validate(m_X509Cert, m_PublicKey, False, m_bDemoRequireInternet)

        'Pull out any custom data returned from the certificate
        m_CustomData = certificate.CustomData

        ' Dates are copied even if the status turns out to be a failure.
        m_InstallDate = certificate.InstallationDate
        m_ExpirationDate = certificate.ExpirationDate

        'Check the individual status values to see what action to take.
        If certificate.Status <> ValidationStatus.Success Then Return certificate.Status

        ' A demo fails if the validator reports it expired, or if its installation date is more
        ' than one day ahead of the local clock. For example, a demo installed five days from now
        ' is treated as expired.
        If certificate.IsDemo Then
            If certificate.IsDemoExpired Then Return ValidationStatus.DemoExpired
            If certificate.InstallationDate > Now.AddDays(1) Then
                'Should never happen unless system clock is manually changed
                Return ValidationStatus.DemoExpired
            End If
        End If

        ' Serial and the demo or licensed flags are set only after every failure check has passed.
        m_strAppSerialNumber = certificate.InstallationGuid

        If certificate.IsDemo Then
            m_bDemoVersion = True
            m_LicOnDemand = certificate.DemoDaysRemaining
        Else
            m_bLicensed = True
        End If

        ' RuntimeKey exposes this value, and VerifyRuntimeKey can check strings of the same form.
        m_strRunTimeKey = certificate.RuntimeKey

        'The certificate is already signed by a license server, no activation is needed.
        If certificate.IsSignatureValid Then
            ' A server-signed certificate needs no activation, so this is the only path that
            ' returns Success without any server call.
            Return ValidationStatus.Success
        Else
            If certificate.IsDemo Then
                m_bDemoVersion = True
            Else
                m_bLicensed = True
            End If
        End If

        ' Background mode returns TempSuccess at once and leaves DeferredLicense True. The thread
        ' updates m_Result and raises DeferredInstallComplete when activation finishes.
        If DeferredCheckInBackground = True Then
            m_bDeferredLicense = True
            'Kick off the async request to modify the certificate and mark activated.
            DoDeferredCheck()
            m_Result = InstallErrorResults.AsyncRequestStarted ' 'This implies that the cert is valid but not activated.
            Return ValidationStatus.TempSuccess
        End If

        'If we got this far, we need to activate the license
        m_Result = DoDeferredCheckSync()

        ' Only NoError and CodeReuseWarning count as activated. Every other result, including no
        ' servers or a network failure, yields TempSuccess with DeferredLicense True. Since
        ' m_bInstallDeferred is not set on this path, a rejection here does not delete the license
        ' file.
        Select Case m_Result
            Case InstallErrorResults.NoError, InstallErrorResults.CodeReuseWarning
                m_bDeferredLicense = False
                Return ValidationStatus.Success
            Case Else
                'No way to distinguish between grace period validation and actual failure without a 
                'DB or registry query which doesn't belong here. Just delegate that down to the caller.
                m_bDeferredLicense = True
                Return ValidationStatus.TempSuccess
        End Select

    End Function

    ''' <summary>
    ''' Installs from an installation code. When a debugger is attached, CheckDebuggerLicense first
    ''' checks this component's own license and may throw. Servers are required only for
    ''' SyncActivationRequired. A code that fails the local check returns InvalidCode before any
    ''' certificate is built or saved.
    ''' </summary>
    Public Function InstallLicense(ByVal InstallationCode As String, ByVal InstallMode As InstallationModes) As InstallErrorResults

        InitInstallState()
        CheckDebuggerLicense()

        If m_AsyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

        If m_ApplicationName = "" OrElse m_ApplicationPassword = "" OrElse m_PublicKey = "" Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        If Not m_bSkipGetLicense AndAlso InstallMode = InstallationModes.SyncActivationRequired Then
            If m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0 Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoServers)
            End If
        End If


        Dim licensekey As LicenseKey = New LicenseKey(InstallationCode, m_ApplicationPassword)
        If Not licensekey.IsValid Then Return InstallErrorResults.InvalidCode

        Dim certificate As LicenseValidator = New LicenseValidator(licensekey, m_ApplicationName, m_ApplicationPassword)
        certificate.AddSystemIdentifiers(m_SystemIdentifiers)
        certificate.CustomData = m_CustomData

        'Get the installation certificate
        m_X509Cert = certificate.CreateX509Certificate()

        'In case we previously had demo code, delete that value
        m_bDemoLicense = False

        ' AsyncAllowDeferred saves the certificate locally and activates in the background,
        ' returning AsyncRequestStarted. SyncActivationRequired saves nothing locally, so only a
        ' server-returned certificate is written. SyncAllowDeferred saves locally and then
        ' activates in place. In both deferred modes m_bInstallDeferred makes a server rejection
        ' delete the saved file.
        Select Case InstallMode
            Case InstallationModes.AsyncAllowDeferred
                'They have the code, run it locally
                SaveX509Document(m_X509Cert, False)

                '----------Deferred activation
                'We have a good code, but do the activation async.
                'Ignore the result, the server is checked regularly
                m_bInstallDeferred = True
                m_bDeferredLicense = True
                DoDeferredCheck()
                Return InstallErrorResults.AsyncRequestStarted
            Case InstallationModes.SyncActivationRequired
                m_Result = DoDeferredCheckSync()
                Return m_Result
            Case InstallationModes.SyncAllowDeferred
                'They have the code, run it locally
                SaveX509Document(m_X509Cert, False)

                '-----------------Deferred activation
                m_bDeferredLicense = True
                m_bInstallDeferred = True
                m_Result = DoDeferredCheckSync()
                Return m_Result
        End Select

    End Function

    'Demo doesn't allow for normal installation mode
    Public Function InstallDemo(ByVal InstallMode As InstallationModes) As InstallErrorResults

        InitInstallState()
        CheckDebuggerLicense()

        If m_AsyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)


        '-----------Deferred activation
        If Not m_bSkipGetLicense AndAlso InstallMode = InstallationModes.SyncActivationRequired Then
            If m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0 Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoServers)
            End If
        End If

        If m_ApplicationName = "" OrElse m_ApplicationPassword = "" OrElse m_PublicKey = "" Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        If m_DemoExpiration <= 0 Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidDemoRequest)
        End If

        Dim certificate As LicenseValidator = New LicenseValidator(Nothing, m_ApplicationName, m_ApplicationPassword)
        certificate.AddSystemIdentifiers(m_SystemIdentifiers)
        certificate.CustomData = m_CustomData

        'Get the temporary documents

        certificate.DemoExpiration = m_DemoExpiration
        ' Demo length is set on the validator before the certificate is created, since
        ' CreateX509Certificate builds the document from the validator's state.
        m_X509Cert = certificate.CreateX509Certificate()

        ' For both deferred modes the demo certificate is written to disk before any server
        ' contact, so the application can run as a demo even if activation later fails.
        If InstallMode <> InstallationModes.SyncActivationRequired Then
            'They have the code, run it locally
            SaveX509Document(m_X509Cert, False)
        End If

        'In case we previously had license code. delete that value
        m_bDemoLicense = True

        ' Branches mirror InstallLicense. Deferred modes set m_bInstallDeferred so a server
        ' rejection deletes the local file, and SyncActivationRequired relies on
        ' DoDeferredCheckSync to save only a server-returned certificate.
        Select Case InstallMode
            Case InstallationModes.AsyncAllowDeferred
                SaveX509Document(m_X509Cert, False)
                'We have a good code, but do the activation async.
                'Ignore the result, the server is checked regularly
                m_bInstallDeferred = True
                m_bDeferredLicense = True
                DoDeferredCheck()
                Return InstallErrorResults.AsyncRequestStarted
            Case InstallationModes.SyncActivationRequired
                m_Result = DoDeferredCheckSync()
                Return m_Result
            Case InstallationModes.SyncAllowDeferred
                SaveX509Document(m_X509Cert, False)
                '-----------------Deferred activation
                m_bInstallDeferred = True
                m_bDeferredLicense = True
                m_Result = DoDeferredCheckSync()
                Return m_Result
        End Select
    End Function

    Public ReadOnly Property RuntimeKey() As String
        Get
            Return m_strRunTimeKey
        End Get
    End Property

    ''' <summary>
    ''' Expects exactly three comma-separated parts. For "S", the second part is parsed as a Guid
    ''' and the third is checked as a signature over it with the public key. For "D", the third part
    ''' is Base64-decoded and XORed with HashHelper.GetHashSubset of the password, and its ASCII
    ''' text must equal the second part. A wrong part count, unknown kind or any parse exception
    ''' (for example "S,notaguid,x") returns False.
    ''' </summary>
    Public Function VerifyRuntimeKey(ByVal runtimekey As String) As Boolean
        If runtimekey = "" Then Return False

        Try

            Dim keysplit() As String = runtimekey.Split(","c)
            If keysplit.Length <> 3 Then Return False

            Select Case keysplit(0)
                Case "S"
                    Dim appsNumber As Guid = New Guid(keysplit(1))
                    Return LicenseKeyVerifier.VerifySignature(m_PublicKey, keysplit(2), appsNumber)
                Case "D"
                    If keysplit(1) <> HashHelper.GetAsciiString(HashHelper.XorBytes(Convert.FromBase64String(keysplit(2)), HashHelper.GetHashSubset(m_ApplicationPassword))) Then Return False

                    Return True
                Case Else
                    Return False
            End Select

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks the code against the password only; no certificate is built and no state changes.
    ''' </summary>
    Public Function VerifyInstallationCode(ByVal InstallCode As String) As Boolean
        Dim licensekey As LicenseKey = New LicenseKey(InstallCode, m_ApplicationPassword)
        Return licensekey.IsValid
    End Function

    ''' <summary>
    ''' The enum member name is the lookup key, so ValidationStatus.DemoExpired yields the localized
    ''' string stored under "DemoExpired".
    ''' </summary>
    Public Function GetResultDescription(ByVal ValidationResult As ValidationStatus) As String
        Dim sResult As String
        sResult = System.Enum.GetName(GetType(ValidationStatus), ValidationResult)
        Return MachineLicenseException.GetLocalizedString(sResult)
    End Function

    ''' <summary>
    ''' Same name-based lookup for installation results, for example
    ''' InstallErrorResults.CodeReuseBlocked looks up "CodeReuseBlocked".
    ''' </summary>
    Public Function GetResultDescription(ByVal InstallationResult As InstallErrorResults) As String
        Dim sResult As String
        sResult = System.Enum.GetName(GetType(InstallErrorResults), InstallationResult)
        Return MachineLicenseException.GetLocalizedString(sResult)
    End Function

    '----------------------------------------------------------------------------------------------
    '----------------Private Class Methods
    '----------------------------------------------------------------------------------------------

    'Read the license definition from resources
    Private Sub LoadResource(ByVal callingAssembly As Assembly, ByVal ResourceName As String)
        Dim cert() As Byte
        Dim resources() As String
        Dim resourceInfo As ResourceReader
        Dim resourceLocator As String

        ' The SerializationFormatter permission is asserted so the ResourceReader below can
        ' deserialize entries under code access security.
        Dim p As SecurityPermission = New SecurityPermission(SecurityPermissionFlag.SerializationFormatter)
        p.Assert()

        ' This check sits outside the Try, so AsyncInProgress reaches the caller unwrapped.
        If m_AsyncInProgress Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)

        Dim resstream As Stream
        Try
            'do the collection manually to allow for case-insensitive matches
            resources = callingAssembly.GetManifestResourceNames

            If resources Is Nothing Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoResource, Nothing, New String() {ResourceName})
            End If

            'in order to allow for multiple manifest names, allow for paths on the left side
            'since GetManifestResourceStream does an exact case match do the matching manually 
            'so that case doesn't matter

            resourceLocator = (ResourceName & ".resources").ToLower
            ' Matching compares the trailing dot-separated parts, ignoring case. For "License",
            ' the locator is "license.resources" with 2 parts, and a manifest name
            ' "Root.Sub.License.resources" splits into 4. Its last 2 parts join to the locator, so
            ' ResourceName becomes the full manifest name. Names with fewer parts are skipped, and
            ' with no match the given name is used as is.
            Dim thisNameSplits() As String = resourceLocator.Split("."c)
            Dim thisNameCount As Integer = thisNameSplits.Length

            Dim resstring As String
            Dim resplit() As String
            Dim resplitcount As Integer
            For Each resstring In resources
                resplit = resstring.ToLower.Split("."c)
                resplitcount = resplit.Length
                If thisNameCount = resplitcount Then
                    'exact split match, do a string compare
                    If resourceLocator = resstring.ToLower Then
                        ResourceName = resstring
                        Exit For
                    End If
                ElseIf resplitcount > thisNameCount Then
                    Dim newstring As String = String.Join(".", resplit, resplitcount - thisNameCount, thisNameCount)
                    If resourceLocator = newstring Then
                        ResourceName = resstring
                        Exit For
                    End If
                End If
            Next

            ' GetManifestResourceStream matches case exactly, which is why the name found above
            ' replaces the caller's spelling.
            resstream = callingAssembly.GetManifestResourceStream(ResourceName)
            If resstream Is Nothing Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoResource, New String() {ResourceName})
            End If

            resourceInfo = New ResourceReader(resstream)

            Dim resourceEntry As IDictionaryEnumerator
            resourceEntry = resourceInfo.GetEnumerator
            ' Entry "a" gives the demo days, "b" the bytes the password is derived from, "c" the
            ' public key and "d" the application name. "DefaultHost" gives a single server URL,
            ' stored without the activator.asmx rewrite the LicenseServers setter applies. Fields
            ' are written directly, so setter validation and resource locks do not apply.
            Do While resourceEntry.MoveNext
                Select Case resourceEntry.Key
                    Case "a"
                        m_DemoExpiration = CInt(resourceEntry.Value)
                    Case "b"
                        cert = CType(resourceEntry.Value, Byte())
                    Case "c"
                        m_PublicKey = resourceEntry.Value.ToString
                    Case "d"
                        m_ApplicationName = resourceEntry.Value.ToString
                        m_LicenseFilePath = Nothing 'force reload of name dependent path
                    Case "DefaultHost"
                        m_LicenseServers = New String() {resourceEntry.Value.ToString}
                End Select
            Loop

            ' Runs after the loop because it needs both entry "b" and the application name, in
            ' whatever order the reader returns them.
            m_ApplicationPassword = HashHelper.GetAsciiString(HashHelper.XorBytes(cert, HashHelper.GetHashSubset(m_ApplicationName)))

        Catch ex As Exception
            ' Every exception inside the Try, including the NoResource ones thrown above, is
            ' rethrown as NoResource with the original as the inner exception.
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoResource, ex, New String() {ResourceName})
        Finally
            If Not resourceInfo Is Nothing Then resourceInfo.Close()
            If Not resstream Is Nothing Then resstream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Any failure, such as a missing file or malformed XML, leaves m_X509Cert as Nothing and only
    ''' traces the message; VerifyLicense turns that into InvalidCertificate.
    ''' </summary>
    Private Sub LoadCert()
        'Attempt to load the license information
        Dim doc As New XmlDocument
        Try

            doc.Load(LicenseFilePath)
            m_X509Cert = doc
        Catch ex As Exception
            'Silently do nothing if the file can't be opened
            Trace.WriteLine(ex.Message)
            m_X509Cert = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' m_X509Cert is updated even if writing fails. With bSetRegisteredFlag, an existing license
    ''' file is kept and nothing is written. Otherwise a DemoInstallOnRegisteredSystem result is
    ''' raised to DemoInstallOnPrevRegisteredSystem before saving. A failed write sets m_Result to
    ''' CertSaveError, which DoDeferredCheckSync checks afterwards.
    ''' </summary>
    Private Sub SaveX509Document(ByVal doc As XmlDocument, ByVal bSetRegisteredFlag As Boolean)
        If doc Is Nothing Then Exit Sub

        m_X509Cert = doc
        Try
            If bSetRegisteredFlag Then
                Dim fi As New FileInfo(LicenseFilePath)
                If fi.Exists Then Exit Sub
                If m_Result = InstallErrorResults.DemoInstallOnRegisteredSystem Then
                    m_Result = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                End If

            End If
            doc.Save(LicenseFilePath)
        Catch ex As Exception
            m_Result = InstallErrorResults.CertSaveError
        End Try
    End Sub

    ''' <summary>
    ''' Removes the local license file, ignoring any error; m_X509Cert in memory is left unchanged,
    ''' but DeferredLicense always becomes False.
    ''' </summary>
    Private Sub DeleteX509Document()
        Try
            Dim fi As New FileInfo(LicenseFilePath)
            If fi.Exists Then fi.Delete()
        Catch
            'ignore
        End Try
        m_bDeferredLicense = False
    End Sub

    ''' <summary>
    ''' Activation core for both the sync and background paths. It encrypts the certificate with the
    ''' public key, which yields the encrypted document, an encrypted hash and a symmetric key. It
    ''' sends these to each server in turn and decodes the reply with that key. The server's signing
    ''' result is mapped onto InstallErrorResults, and any returned certificate is saved.
    ''' </summary>
    Private Function DoDeferredCheckSync() As InstallErrorResults
        Dim bStartThread As Boolean = m_bInstallDeferred
        Dim encryptedcert As Byte()
        Dim bAdditionalSystemError As Boolean
        Dim encryptedServerHash As Byte() = Nothing
        Dim symmetricKey As Byte() = Nothing
        Dim x509cert As XmlDocument = Nothing
        Dim liccert As Byte() = Nothing

        ' Captured and reset first, so only the call made right after an install that saved a
        ' local file can delete that file on rejection.
        m_bInstallDeferred = False

        Try
            If Not m_bSkipGetLicense Then
                If m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0 Then
                    m_Result = InstallErrorResults.NoLicenseServers
                    Return m_Result
                End If
            End If

            Dim signResult As SigningResults
            Dim activationClient As ActivationCaller

            Dim server As String
            Dim server_result As Boolean

            Try
                ' The symmetric key comes back through a ByRef argument and is needed later to
                ' decode the server reply. A Nothing result or any exception ends activation as
                ' InvalidCertificate.
                encryptedcert = LicenseKeyVerifier.EncryptSymmetricKey(m_PublicKey, m_X509Cert, encryptedServerHash, symmetricKey)
                If encryptedcert Is Nothing OrElse encryptedServerHash Is Nothing Then
                    m_Result = InstallErrorResults.InvalidCertificate
                    Return InstallErrorResults.InvalidCertificate
                End If
            Catch
                m_Result = InstallErrorResults.InvalidCertificate
                Return InstallErrorResults.InvalidCertificate
            End Try

            ' Encryption still runs when server activation is disabled, so an invalid certificate
            ' is reported as such rather than as DeferServerError.
            If m_bSkipGetLicense Then
                'server activation is disabled
                m_Result = InstallErrorResults.DeferServerError
                Return InstallErrorResults.DeferServerError
            End If

            activationClient = New ActivationCaller
            activationClient.Timeout = m_timeout

            activationClient.AllowAutoRedirect = True
            ' Servers are tried in order. ServerError or NoSuchApplication moves on to the next
            ' server, and any other result stops the loop. Communication exceptions are swallowed.
            ' If every server throws, server_result stays False and the result becomes
            ' NoLicenseServer. If the last server answered with a retriable result, that result
            ' stands.
            For Each server In m_LicenseServers
                activationClient.Url = server
                Try
                    liccert = activationClient.Activate(m_ApplicationName, encryptedcert, encryptedServerHash, signResult)
                    If Not liccert Is Nothing Then
                        'decode the returned certificate with the symmetric key
                        liccert = HashHelper.XorBytes(liccert, symmetricKey)
                    End If
                    server_result = True
                    Select Case signResult
                        Case SigningResults.ServerError, SigningResults.NoSuchApplication        'Retriable error - try another server
                            Continue For
                        Case Else
                            Exit For
                    End Select
                Catch ex As Exception
                    'Ignore communication errors and try the next server
                End Try
            Next

            If server_result = False Then signResult = SigningResults.NoLicenseServer

            ' A reply that is not valid XML throws here and is reported by the outer Catch as
            ' ServerError, without saving anything.
            If Not liccert Is Nothing Then
                Dim liceMem As MemoryStream = New MemoryStream(liccert)
                x509cert = New XmlDocument
                x509cert.Load(liceMem)
            End If

            ' Rejections (AlreadySigned, CertInvalid, CodeReuseBlock, DemoExpired, InvalidCode)
            ' delete the local file only after a deferred install. ServerError, NoSuchApplication
            ' and CodeReuseWarning leave the file alone.
            Select Case signResult
                Case SigningResults.AlreadySigned
                    'We shouldn't install multiple times. Treat this as a failure.
                    'quietly fail locally if operation was internal
                    m_Result = InstallErrorResults.InvalidCertificate
                    If bStartThread = True Then DeleteX509Document()
                Case SigningResults.CertInvalid 'Invalid certificate could be deleted
                    m_Result = InstallErrorResults.InvalidCertificate
                    If bStartThread = True Then DeleteX509Document()
                Case SigningResults.CodeReuseBlock 'Code has been signed per machine code version
                    m_Result = InstallErrorResults.CodeReuseBlocked
                    If bStartThread = True Then DeleteX509Document()
                Case SigningResults.CodeReuseWarning
                    m_Result = InstallErrorResults.CodeReuseWarning
                    'Don't delete the file, code is signed
                Case SigningResults.DemoExpired
                    m_Result = InstallErrorResults.DemoExpired
                    If bStartThread = True Then DeleteX509Document()
                Case SigningResults.DemoInstallOnRegisteredSystem
                    ' A demo on a machine already registered is PrevRegistered when it follows a
                    ' deferred install or an existing deferred demo. Otherwise it is
                    ' RegisteredSystem, and bAdditionalSystemError makes SaveX509Document keep any
                    ' existing license file rather than overwrite it.
                    If bStartThread = True Then
                        m_Result = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                    ElseIf m_bDeferredLicense AndAlso m_bDemoVersion Then
                        m_Result = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                    Else
                        m_Result = InstallErrorResults.DemoInstallOnRegisteredSystem
                        bAdditionalSystemError = True
                    End If
                Case SigningResults.InvalidCode
                    m_Result = InstallErrorResults.InvalidCode
                    If bStartThread = True Then DeleteX509Document()
                Case SigningResults.NoSuchApplication        'Likely no such code
                    m_Result = InstallErrorResults.NoSuchApplication
                Case SigningResults.ServerError
                    m_Result = InstallErrorResults.ServerError
                Case SigningResults.Success
                    m_Result = InstallErrorResults.NoError
                Case SigningResults.NoLicenseServer
                    m_Result = InstallErrorResults.NoLicenseServers
            End Select

            'In all cases, save the most recent certificate except for a server error or if no license server returned a cert
            'In a communication error, don't change the currently held 'certificate
            'In the cases where we keep the existing certificate, the x509cert variable will be nothing
            If Not x509cert Is Nothing Then
                ' Passing bAdditionalSystemError keeps an existing non-demo license file from
                ' being replaced by the returned demo certificate.
                SaveX509Document(x509cert, bAdditionalSystemError)
                'No matter how the server result comes out, there is a new certificate in play.
                If Not m_Result = InstallErrorResults.CertSaveError Then m_bDeferredLicense = False
            End If

            Return m_Result
        Catch e As System.Exception
            m_Result = InstallErrorResults.ServerError
            Return m_Result
        Finally
            ' The event fires only for background checks and runs on that background thread, so
            ' handlers touching UI must marshal themselves. Because Finally runs after the Return
            ' value is set, handlers see the final m_Result. The flag is then cleared, which
            ' re-enables the setters.
            If m_AsyncInProgress Then
                RaiseEvent DeferredInstallComplete(Me, New ClientLicenseEventArgs(m_Result))
            End If
            m_AsyncInProgress = False
        End Try
    End Function

    'Kick off another thread to handle the original install request
    Private Function DoDeferredCheck() As InstallErrorResults
        ' m_AsyncInProgress is set before Start so the new thread and any caller see the component
        ' as busy from the first moment.
        m_DeferredCheckInBackground = New Thread(AddressOf DoDeferredCheckAsync)
        m_DeferredCheckInBackground.Name = "InstallActivationThread"
        m_AsyncInProgress = True
        m_DeferredCheckInBackground.Start()
        Return InstallErrorResults.AsyncRequestStarted
    End Function

    ''' <summary>
    ''' Clears the thread reference after activation so InstallThread reports Nothing once the work
    ''' is done.
    ''' </summary>
    Private Sub DoDeferredCheckAsync()
        DoDeferredCheckSync()
        m_DeferredCheckInBackground = Nothing
    End Sub

    ''' <summary>
    ''' Resets only the per-call status; serial, dates, demo days and runtime key keep their
    ''' previous values.
    ''' </summary>
    Private Sub InitInstallState()
        m_bDemoVersion = False
        m_bLicensed = False
        m_bDeferredLicense = False
        m_Result = InstallErrorResults.NoOperationCalled
    End Sub

    ''' <summary>
    ''' Provides an internet time for the client demo when DemoRequireInternet is checked.
    ''' </summary>
    ''' <param name="WaitTime">Number of milliseconds to wait for response</param>
    ''' <returns>An internet date (UTC), or Nothing when the attempt fails</returns>
    Public Function GetInternetTime(Optional ByVal WaitTime As Integer = 150) As Date
        Try
            Dim timeClient As NetworkTimeClient = New NetworkTimeClient
            Return timeClient.GetNetworkTime(WaitTime)
        Catch e As System.Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ASCII encoding turns any non-ASCII character into "?", so the data sent to servers must be
    ''' plain ASCII to survive the round trip.
    ''' </summary>
    Private Function GetBytes(ByVal str As String) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(str)
    End Function

    Private Function GetString(ByVal b() As Byte) As String
        Return System.Text.Encoding.ASCII.GetString(b)
    End Function

    ''' <summary>
    ''' RijndaelManaged uses its defaults here (CBC mode, PKCS7 padding, 128-bit block), and the
    ''' 16-byte key from callers gives a 128-bit key. Any error, such as a wrong key or IV length,
    ''' yields Nothing. FlushFinalBlock writes the padding before the buffer is copied out.
    ''' </summary>
    Private Function RijndaelEncrypt(ByVal data As Byte(), ByVal key As Byte(), ByVal iv As Byte()) As Byte()
        Dim stream As CryptoStream = Nothing
        Dim rijndael As RijndaelManaged = Nothing
        Dim transform As ICryptoTransform = Nothing
        Dim encrypted As Byte() = Nothing

        Try
            rijndael = New RijndaelManaged
            rijndael.Key = key
            rijndael.IV = iv
            transform = rijndael.CreateEncryptor()
            Dim memory As New MemoryStream
            stream = New CryptoStream(memory, transform, CryptoStreamMode.Write)
            stream.Write(data, 0, data.Length)
            stream.Flush()
            stream.FlushFinalBlock()
            encrypted = memory.ToArray
        Catch e As System.Exception
            'silently ignore, Nothing is returned
        Finally
            If Not stream Is Nothing Then stream.Close()
            If Not transform Is Nothing Then transform.Dispose()
            If Not rijndael Is Nothing Then rijndael.Clear()
        End Try
        Return encrypted
    End Function

    ''' <summary>
    ''' All but the last block is read in one call, and the rest byte by byte until ReadByte returns
    ''' -1, which is when the padding is removed. For example, 48 bytes of ciphertext with a 16-byte
    ''' block reads 32 bytes at once and then the final block. Input of 16 bytes or less goes
    ''' straight to the byte loop. Any error yields Nothing.
    ''' </summary>
    Private Function RijndaelDecrypt(ByVal data As Byte(), ByVal key As Byte(), ByVal iv As Byte()) As Byte()
        Dim stream As CryptoStream
        Dim rijndael As RijndaelManaged = Nothing
        Dim transform As ICryptoTransform = Nothing
        Dim decrypted As Byte() = Nothing

        Try
            rijndael = New RijndaelManaged
            rijndael.Key = key
            rijndael.IV = iv
            transform = rijndael.CreateDecryptor()


            ' Create the streams used for decryption. 
            Dim msDecrypt As New IO.MemoryStream(data)
            Dim dataLength As Integer = data.Length

            stream = New CryptoStream(msDecrypt, transform, CryptoStreamMode.Read)

            Dim memory As New MemoryStream

            ' Read the decrypted bytes from the decrypting stream
            ' and place them in a string.
            Dim readbyte As Integer

            'Since the output can contain a null character that results in an incorrect read
            'read all the bytes directly, except the padding.
            If dataLength > (rijndael.BlockSize \ 8) Then
                'We have a good amount of data to read directly
                dataLength -= (rijndael.BlockSize \ 8)
                Dim readbytes(dataLength) As Byte
                stream.Read(readbytes, 0, dataLength)
                memory.Write(readbytes, 0, dataLength)
            End If

            'The rest, do a normal read operation
            Do
                readbyte = stream.ReadByte
                If readbyte < 0 Then Exit Do
                memory.WriteByte(Convert.ToByte(readbyte))
            Loop

            decrypted = memory.ToArray
        Catch e As System.Exception
            'silently ignore, Nothing is returned
        Finally
            If Not transform Is Nothing Then transform.Dispose()
            If Not rijndael Is Nothing Then rijndael.Clear()
        End Try

        Return decrypted
    End Function

    'Decrypts server data with Rijndael, using a key derived from the SHA1 hash of encryptkey.
    Public Function GetEncryptedServerData(ByVal encryptkey As String, ByVal iv As Byte(), ByVal data As String) As String
        Dim rijndaelKey(15) As Byte
        Dim utf As UnicodeEncoding = New UnicodeEncoding
        Dim clear As Byte()
        Dim rijndaelencrypted As Byte()

        Try
            Dim keyHash() As Byte = HashHelper.ComputeSha1(encryptkey)
            Array.Copy(keyHash, 2, rijndaelKey, 0, 16)

            '1. Decrypt using Rijndael
            Dim encrypted As Byte() = Convert.FromBase64String(data)

            Dim strEncrypted As String = New String(utf.GetChars(encrypted))
            rijndaelencrypted = Convert.FromBase64String(strEncrypted)
            clear = RijndaelDecrypt(rijndaelencrypted, rijndaelKey, iv)
            If clear Is Nothing Then Return Nothing
            Return GetString(clear)
        Catch e As System.Exception
            Return Nothing
        End Try
    End Function

    'Option to send data to the licensing servers
    Public Function EncryptServerData(ByVal encryptkey As String, ByVal iv As Byte(), ByVal serverdatastring As String) As Byte()
        Dim rijndaelKey(15) As Byte
        Dim serverinfo() As Byte
        Dim encrypted() As Byte
        Dim textCrypt As String

        Try
            Dim keyHash() As Byte = HashHelper.ComputeSha1(encryptkey)
            Array.Copy(keyHash, 2, rijndaelKey, 0, 16)

            '1. Encrypt using Rijndael
            Dim clear() As Byte = GetBytes(serverdatastring)
            encrypted = RijndaelEncrypt(clear, rijndaelKey, iv)
            If encrypted Is Nothing Then Return Nothing
            textCrypt = Convert.ToBase64String(encrypted)

            Dim utfEncrypted As UnicodeEncoding = New UnicodeEncoding
            serverinfo = utfEncrypted.GetBytes(textCrypt)

        Catch e As System.Exception
            Return Nothing
        End Try

        Return serverinfo
    End Function

    '------------------------------------------------------------------------------------------
    '-------------------Method which ensures validation and throws an error if not valid
    '------------------------------------------------------------------------------------------
    Friend Sub CheckDebuggerLicense()
        ' Does nothing unless a debugger is attached. The first check's result is cached in the
        ' shared fields, and a failure is rethrown from g_ErrorMessage on every later call.
        If System.Diagnostics.Debugger.IsAttached = False Then Exit Sub

        If g_bCheckedLicense Then
            If g_bLicenseValid = False Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.LicenseFailure, New String() {g_ErrorMessage})
            End If
            Return
        End If

        If g_ExecLicense Is Nothing Then
            ' The resource is read from the assembly containing this class, because the caller of
            ' that constructor is this method.
            g_ExecLicense = New ClientLicense(ProductIdentifier)
        End If

        SyncLock g_ExecLicense
            ' Background verification means an unactivated but valid certificate counts, so both
            ' Success and TempSuccess pass. VerifyLicense does not call this method, so there is
            ' no recursion.
            Dim result As ValidationStatus = g_ExecLicense.VerifyLicense(True)

            g_bCheckedLicense = True

            Select Case result
                Case ValidationStatus.Success, ValidationStatus.TempSuccess
                    g_bLicenseValid = True
                Case Else
                    g_ErrorMessage = GetResultDescription(result)
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.LicenseFailure, New String() {g_ErrorMessage})
            End Select
        End SyncLock
    End Sub

End Class
