Imports System.Collections
Imports System.ComponentModel

''' <summary>
''' Values are implicit, from Success = 0 to DemoNoInternetDate = 8. Only Success and
''' TempSuccess mean the application may run. Inserting or reordering members renumbers
''' everything after the change.
''' </summary>
Public Enum ValidationStatus
    ''' <summary>
    ''' Success, install key verified
    ''' </summary>
    ''' <remarks></remarks>
    Success

    ''' <summary>
    ''' Success, install key will time out after a specified time
    ''' </summary>
    ''' <remarks></remarks>
    TempSuccess

    ''' <summary>
    ''' The license file doesn't provide a license for the specified application, or it's corrupt
    ''' </summary>
    ''' <remarks></remarks>
    MissingOrIncorrectApplication

    ''' <summary>
    ''' The signature file failed verification. So the signature file was either corrupted
    ''' , modified, or was created with a different private key. In any case this indicates
    ''' the app won't run on this system.
    ''' </summary>
    ''' <remarks></remarks>
    SignatureVerificationError

    ''' <summary>
    ''' The public key specified in the license file doesn't have a valid certificate
    ''' signature
    ''' </summary>
    ''' <remarks></remarks>
    InvalidCertificate

    ''' <summary>
    ''' There is no install key for the application.
    ''' </summary>
    ''' <remarks></remarks>
    MissingInstallKey

    ''' <summary>
    ''' The install key isn't valid for this particular system.
    ''' </summary>
    ''' <remarks></remarks>
    IncorrectSystem

    ''' <summary>
    ''' The period evaluation has expired
    ''' </summary>
    ''' <remarks></remarks>
    DemoExpired

    ''' <summary>
    ''' The demo signature time is a bit off and can't be verified due to no internet connection
    ''' </summary>
    ''' <remarks></remarks>
    DemoNoInternetDate

End Enum


''' <summary>
''' Installation modes that determine how code requests are
''' sent to the license server. Each type of license has a specified
''' script.
''' </summary>
''' <remarks></remarks>
Public Enum InstallationModes
    ''' <summary>
    ''' Execute code in main thread; raise error if challenge/response can't be handled
    ''' due to a connection problem. This is the strictest level
    ''' and should be used if every instance installment is tracked (counted license). Could
    ''' also be used for demo installations.
    ''' </summary>
    ''' <remarks></remarks>
    SyncActivationRequired

    ''' <summary>
    ''' Execute in main thread, but ignores system-level errors.
    ''' and allows "Retry Later" responses to go unhandled. If you're 
    ''' trying not to hassle your customers with a "Try again later"
    ''' you can use this to put off the installs. Suitable for
    ''' locked-system installations with a fixed number of systems.
    ''' </summary>
    ''' <remarks>If our computer matches the fingerprint of our system
    ''' internet connections don't matter.</remarks>
    SyncAllowDeferred

    ''' <summary>
    ''' The most relaxed installation environment; happens in the background,
    ''' ignores all errors except for reuse codes. Should only be used
    ''' with a "lock to particular system" fingerprint, or with an
    ''' empty fingerprint.
    ''' </summary>
    ''' <remarks></remarks>
    AsyncAllowDeferred

End Enum

''' <summary>
''' NoError to DemoInstallOnPrevRegisteredSystem are 0 to 5, FatalError is 99, and the members
''' from InvalidCode onward count up from 100 to NoOperationCalled = 108. Inserting a member
''' renumbers the ones after it. SigningResults uses different numbers for the same names, for
''' example InvalidCode is 2 there but 100 here, so converting between the two must go by name
''' and not by cast. SigningResults is written as XML by member name, so renaming one of its
''' members changes the serialized text.
''' </summary>
Public Enum InstallErrorResults
    ''' <summary>
    ''' Code activated successfully
    ''' </summary>
    ''' <remarks></remarks>
    NoError

    ''' <summary>
    ''' The code has been activated on several computers before. Though this
    ''' is allowed the code may have been leaked and your sales department
    ''' should be warned.
    ''' </summary>
    ''' <remarks></remarks>
    CodeReuseWarning

    ''' <summary>
    ''' The code was deferred due to server being down
    ''' </summary>
    ''' <remarks></remarks>
    DeferServerError

    ''' <summary>
    ''' Returned if code was deferred but async calls weren't allowed (and
    ''' server was able to activate asynchronously)
    ''' </summary>
    ''' <remarks></remarks>
    AsyncRequestStarted

    ''' <summary>
    ''' Throw if no valid server location is set and server action is required
    ''' </summary>
    ''' <remarks></remarks>
    NoLicenseServers

    ''' <summary>
    ''' Attempt was made to do a demo install on a system that's already
    ''' registered (demo license after working license expired)
    ''' </summary>
    ''' <remarks></remarks>
    DemoInstallOnPrevRegisteredSystem

    ''' <summary>
    ''' Unhanded generic error
    ''' </summary>
    ''' <remarks></remarks>
    FatalError = 99

    ''' <summary>
    ''' The install code wasn't valid
    ''' </summary>
    ''' <remarks></remarks>
    InvalidCode = 100

    ''' <summary>
    ''' The code has been used too many times and has been blocked
    ''' </summary>
    ''' <remarks></remarks>
    CodeReuseBlocked

    ''' <summary>
    ''' Invalid certificate (corrupted, tampered with, or have wrong serial number)
    ''' </summary>
    ''' <remarks></remarks>
    InvalidCertificate

    ''' <summary>
    ''' There was a problem communicating with the server
    ''' </summary>
    ''' <remarks>Typically the web service needed to be upgraded </remarks>
    ServerError

    ''' <summary>
    ''' The specified application hasn't been registered on the server
    ''' </summary>
    ''' <remarks></remarks>
    NoSuchApplication

    ''' <summary>
    ''' Demo install attempt on a system with a previous non-demo license
    ''' </summary>
    ''' <remarks></remarks>
    DemoInstallOnRegisteredSystem

    ''' <summary>
    ''' The Demo code has expired
    ''' </summary>
    ''' <remarks></remarks>
    DemoExpired

    ''' <summary>
    ''' A certificate was returned by the server, but we couldn't save it
    ''' </summary>
    ''' <remarks></remarks>
    CertSaveError

    ''' <summary>
    ''' Returned for an InstallationError if the installation code hasn't been called yet.
    ''' This error can happen if the web site activation threw an error or if the
    ''' application didn't call activate.
    ''' </summary>
    ''' <remarks></remarks>
    NoOperationCalled
End Enum

''' <summary>
''' Deployable licenses server can return any of the following status results
''' If any step of the deployable licensing process succeeds without error
''' it will return success.
''' </summary>
''' <remarks></remarks>
<System.Xml.Serialization.XmlType(Namespace:="http://licenseserver.example/")> _
Public Enum SigningResults
    ''' <summary>
    ''' Success
    ''' </summary>
    ''' <remarks></remarks>
    Success

    ''' <summary>
    ''' Attempt to create demo on expired code
    ''' </summary>
    ''' <remarks></remarks>
    DemoExpired

    ''' <summary>
    '''Code not recognized by licensing web service
    ''' </summary>
    ''' <remarks></remarks>
    InvalidCode

    ''' <summary>
    ''' Code reused (warning)
    ''' </summary>
    ''' <remarks></remarks>
    CodeReuseWarning

    ''' <summary>
    ''' Code reuse blocked (block signing)
    ''' </summary>
    ''' <remarks></remarks>
    CodeReuseBlock

    ''' <summary>
    ''' Certificate invalid or tampered wtih
    ''' </summary>
    ''' <remarks></remarks>
    CertInvalid

    ''' <summary>
    ''' Licensing web server error. Can also be thrown if web server doesn't have an updated
    ''' version of the web service
    ''' </summary>
    ''' <remarks></remarks>
    ServerError

    ''' <summary>
    ''' Code has already been signed
    ''' </summary>
    ''' <remarks></remarks>
    AlreadySigned

    ''' <summary>
    ''' Client has specified an application that's unknown to the server
    ''' </summary>
    ''' <remarks></remarks>
    NoSuchApplication

    ''' <summary>
    ''' Returned during an attempt to create an "Extension" using a working code
    ''' </summary>
    ''' <remarks></remarks>
    DemoInstallOnRegisteredSystem

    ''' <summary>
    ''' Returned when attempting to create an "Extension" when the client doesn't have
    ''' a working license server
    ''' </summary>
    ''' <remarks></remarks>
    NoLicenseServer

End Enum

''' <summary>
''' Interface among components to enable licensed components to
''' request license keys.
''' </summary>
''' <remarks></remarks>
Public Interface IDlsLicensedComponent

    ''' <summary>
    ''' Returns a license key that an assembly can validate against its
    ''' local run-time key. This key must return False for all 
    ''' matching usages for machines that aren't using a machine-locked
    ''' component, and must return True if running on one of the machines installed
    ''' on via key generation library.
    ''' </summary>
    ''' <param name="usage"><see>LicenseUsageMode</see>design-time is design usage, runtime from app</param>
    ''' <returns>A string to be saved for later use at runtime. Design-time and runtime keys
    ''' must match to obtain license.</returns>
    ''' <remarks>The DLS uses a two-step process; in the first step the key is obtained
    ''' at design-time and saved to disk. In the second step, any licensed components
    ''' must be called (directly or indirectly) by startup code, to set their run-time
    ''' key. This "handshake" enables components to function when instantiated in Me.foo
    ''' in a form instead of Dim frmFoo as New Form1.</remarks>
    Function GetLicenseKey(ByVal usage As System.ComponentModel.LicenseUsageMode) As String

    ''' <summary>
    ''' In this <see>handshake</see> approach, a licensed component is queried
    ''' at run-time with the Key as determined during design-time. The component
    ''' uses this key to set its run-time attributes but must not itself perform any
    ''' activation or connection-related tasks.
    ''' </summary>
    ''' <param name="RuntimeKey">The runtime key as obtained through GetLicenseKey</param>
    ''' <returns>True if the runtime key matches running machine; False if it fails</returns>
    ''' <remarks></remarks>
    Function VerifyLicenseKey(ByVal RuntimeKey As String) As Boolean


End Interface
