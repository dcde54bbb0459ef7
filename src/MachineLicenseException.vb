' An application exception that carries a MachineLicenseExceptionTypes value along with a message
' looked up in an embedded resource table. The CreateException factories use the enum name as the
' resource key and can fill the message's placeholders from string parameters. They then record
' the type on the new instance. GetLocalizedString creates one shared ResourceManager on first
' use, under a lock. GetObjectData and the protected constructor carry the type through
' serialization.
Imports System.Resources
Imports System.Globalization
Imports System.Runtime.Serialization
<Serializable()> _
<DoNotObfuscate()> _
Public NotInheritable Class MachineLicenseException
    Inherits ApplicationException
    Private Shared m_ResourceManager As ResourceManager
    ''' <summary>
    ''' This array serves only as the shared lock object for creating the resource manager and for
    ''' the lookups made with it.
    ''' </summary>
    Private Shared m_SyncRoot() As Integer = New Integer() {0}
    Public Enum MachineLicenseExceptionTypes
        Undefined
        NoApplication
        InvalidDemoRequest
        InvalidInstallCode
        AsyncInProgress
        BadName
        BadSystemID
        NoResource
        NoServers
        InvalidCustomData
        LicenseFailure
    End Enum
    Private m_ExceptionType As MachineLicenseExceptionTypes

    ''' <summary>
    ''' Instances built through the public constructors keep the default value, Undefined. Only
    ''' CreateException and deserialization set this field.
    ''' </summary>
    ReadOnly Property ExceptionType() As MachineLicenseExceptionTypes
        Get
            Return m_ExceptionType
        End Get
    End Property

    ''' <summary>
    ''' The message is itself tried as a resource key, and text with no matching entry passes
    ''' through unchanged. This is what lets CreateException pass in a message it has already built.
    ''' </summary>
    Sub New(ByVal message As String)
        MyBase.New(GetLocalizedString(message))
    End Sub
    Sub New(ByVal message As String, ByVal innerexception As Exception)
        MyBase.New(GetLocalizedString(message), innerexception)
    End Sub
    Sub New()
        MyBase.New(GetLocalizedString("Undefined"))
    End Sub
    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        ' Reads the value that GetObjectData wrote under the same key, so the two key names must
        ' match.
        m_ExceptionType = CType(info.GetInt32("ExceptionType"), MachineLicenseExceptionTypes)
    End Sub
    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("ExceptionType", CInt(m_ExceptionType))
    End Sub

    Friend Shared Function CreateException(ByVal ExceptionType As MachineLicenseExceptionTypes) As MachineLicenseException
        Dim ex As MachineLicenseException
        ex = CreateException(ExceptionType, Nothing, Nothing)
        ex.m_ExceptionType = ExceptionType
        Return ex
    End Function
    Friend Shared Function CreateException(ByVal ExceptionType As MachineLicenseExceptionTypes, ByVal Parameters() As String) As MachineLicenseException
        Dim ex As MachineLicenseException
        ex = CreateException(ExceptionType, Nothing, Parameters)
        ex.m_ExceptionType = ExceptionType
        Return ex
    End Function
    Friend Shared Function CreateException(ByVal ExceptionType As MachineLicenseExceptionTypes, ByVal InnerException As Exception, ByVal Parameters() As String) As MachineLicenseException
        Dim msg As String
        Dim EnumName As String
        Dim ex As MachineLicenseException

        ' A number outside the enum gives a Nothing name. The lookup then fails inside
        ' GetLocalizedString and echoes Nothing back, so the comparison below still picks
        ' "Undefined error".
        EnumName = [Enum].GetName(GetType(MachineLicenseExceptionTypes), ExceptionType)
        msg = GetLocalizedString(EnumName)

        'if GetLocalized has not found a name, it echoes back the 
        'value.
        If EnumName = msg Then
            msg = "Undefined error"
        End If

        If Not Parameters Is Nothing Then
            Try
                ' Placeholders such as {0} are filled from Parameters. A format error, such as {2}
                ' with only two parameters, is swallowed and the unformatted message is kept.
                msg = String.Format(CultureInfo.CurrentCulture, msg, Parameters)
            Catch
            End Try
        End If

        If InnerException Is Nothing Then
            ex = New MachineLicenseException(msg)
        Else
            ex = New MachineLicenseException(msg, InnerException)
        End If
        ex.m_ExceptionType = ExceptionType
        Return ex
    End Function

    ''' <summary>
    ''' Loads "&lt;namespace&gt;.Errors", here "Ralnorix.MachineLicense.Errors", on first use. A
    ''' Nothing culture means the current UI culture. Any failure or missing entry returns
    ''' ExceptionName itself.
    ''' </summary>
    Friend Shared Function GetLocalizedString(ByVal ExceptionName As String) As String
        Dim s As String = ExceptionName
        Try
            SyncLock m_SyncRoot
                If m_ResourceManager Is Nothing Then
                    m_ResourceManager = New ResourceManager(GetType(MachineLicenseException).Namespace & ".Errors", GetType(MachineLicenseException).Assembly)
                End If
                s = m_ResourceManager.GetString(ExceptionName, Nothing)
                If s Is Nothing Then
                    s = ExceptionName
                End If
            End SyncLock
        Catch
        End Try
        Return s
    End Function

End Class
