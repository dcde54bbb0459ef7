Imports System.Management
Imports Microsoft.Win32
Imports System.Security
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Text


''' <summary>
''' Interface used to identify system information
''' </summary>
''' <remarks></remarks>
Public Interface ISystemIdentifier
    ''' <summary>
    ''' Name labels the kind of identifier. Values holds one or more Base64 hashes, or Nothing
    ''' when the value can't be read.
    ''' </summary>
    ReadOnly Property Name() As String
    ReadOnly Property Values() As String()
End Interface


''' <summary>
''' Identifes based upon the Windows machine name
''' </summary>
''' <remarks></remarks>
Friend Class MachineNameIdentifier
    Implements ISystemIdentifier


    Public ReadOnly Property Name() As String Implements ISystemIdentifier.Name
        Get
            Return "MachineName"
        End Get
    End Property

    Public ReadOnly Property Values() As String() Implements ISystemIdentifier.Values
        Get
            Dim mn As String
            Dim mbHash As Byte()
            Try
                mn = System.Environment.MachineName
                ' The SHA-256 hash is 32 bytes, which becomes 44 Base64 characters. Renaming
                ' the computer changes this value.
                mbHash = HashHelper.ComputeSha256(mn)
                Return New String() {System.Convert.ToBase64String(mbHash)}
            Catch
                ' Nothing is returned here, not an empty array. Consumers must allow for both.
                Return Nothing
            End Try

        End Get
    End Property
End Class

''' <summary>
''' Identifes based upon the Network Interface Card MAC
''' </summary>
''' <remarks></remarks>
Friend Class NicMacIdentifier
    Implements ISystemIdentifier


    Public ReadOnly Property Name() As String Implements ISystemIdentifier.Name
        Get
            Return "NICMAC"
        End Get
    End Property

    Public ReadOnly Property Values() As String() Implements ISystemIdentifier.Values
        Get
            ' A new reader is created on every call, so adapters are queried again each time.
            Dim mi As New NetworkAdapterIdentifier
            Return mi.GetMacAddresses
        End Get
    End Property

End Class


''' <summary>
''' Returns the hashed MAC addresses of the network adapters
''' </summary>
''' <remarks></remarks>
Friend Class NetworkAdapterIdentifier

    ' from iphlpapi.h
    Private Const ERROR_BUFFER_OVERFLOW As Integer = 111
    ''' <summary>
    ''' These constants mirror iphlpapi.h. The string sizes in AdapterInfo add 4 to them, as the
    ''' native structure does, for example 256 + 4 = 260.
    ''' </summary>
    Private Const MAX_ADAPTER_DESCRIPTION_SIZE As Integer = 128
    Private Const MAX_ADAPTER_NAME_LENGTH As Integer = 256
    Private Const MAX_ADAPTER_ADDRESS_LENGTH As Integer = 8
    Private Const DEFAULT_MINIMUM_ENTITIES As Integer = 32
    Private Const MAX_HOSTNAME_LEN As Integer = 128
    Private Const MAX_DOMAIN_NAME_LEN As Integer = 128
    Private Const MAX_SCOPE_ID_LEN As Integer = 256

    Private Const MIB_IF_TYPE_OTHER As Integer = 1
    Private Const MIB_IF_TYPE_ETHERNET As Integer = 6
    Private Const MIB_IF_TYPE_TOKENRING As Integer = 9
    Private Const MIB_IF_TYPE_FDDI As Integer = 15
    Private Const MIB_IF_TYPE_PPP As Integer = 23
    Private Const MIB_IF_TYPE_LOOPBACK As Integer = 24
    Private Const MIB_IF_TYPE_SLIP As Integer = 28

    ''' <summary>
    ''' Retrieves the adapter information of the local computer
    ''' </summary>
    ''' <param name="pAdapterInfo"></param>
    ''' <param name="pBufOutLen"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Ansi Function GetAdaptersInfo Lib "IPHLPAPI.DLL" ( _
        ByVal pAdapterInfo As IntPtr, _
        ByRef pBufOutLen As Integer) _
        As Integer

    Private Function MACInfoToString(ByVal m As AdapterInfo) As String
        Dim MAC As New StringBuilder
        Dim j As Integer

        Select Case m.AdapterType
            ' Only Ethernet, FDDI and token ring adapters count. Loopback, PPP, SLIP and other
            ' types give Nothing and are skipped by the caller.
            Case MIB_IF_TYPE_ETHERNET, MIB_IF_TYPE_FDDI, MIB_IF_TYPE_TOKENRING
                For j = 0 To m.AddressLength - 1
                    With MAC
                        ' Bytes are written as two uppercase hex digits with no separators,
                        ' for example 00-1A-2B-3C-4D-5E becomes 001A2B3C4D5E. Any change of
                        ' case or separator changes every hash.
                        .Append(String.Format("{0:X2}", m.Address(j)))
                    End With
                Next j
                Return System.Convert.ToBase64String(HashHelper.ComputeSha256(MAC.ToString))
            Case Else
                Return Nothing
        End Select
    End Function


    Friend Function GetMacAddresses() As String()


        Dim i As Integer
        Dim strMac As String

        ' ask for the size of the array:
        Dim sizeInfo As Integer = 0

        Dim pBuffer As IntPtr
        Dim p As PermissionSet
        'Assert the needed permissions only when called from within this assembly
        If System.Reflection.Assembly.GetExecutingAssembly Is System.Reflection.Assembly.GetCallingAssembly Then
            p = New PermissionSet(PermissionState.None)
            p.AddPermission(New SecurityPermission(SecurityPermissionFlag.UnmanagedCode))
            p.AddPermission(New ReflectionPermission(PermissionState.Unrestricted))
            p.Assert()
        End If


        ' get the size
        i = GetAdaptersInfo(IntPtr.Zero, sizeInfo)

        If i = ERROR_BUFFER_OVERFLOW Then

            ' get a buffer of the right size
            pBuffer = Marshal.AllocCoTaskMem(sizeInfo)

            Dim idx As Integer
            Dim al As ArrayList
            Dim m As AdapterInfo
            Dim pTemp As IntPtr

            ' need to zero out the buffer:
            For idx = 0 To sizeInfo - 1
                Marshal.WriteByte(pBuffer, idx, 0)
            Next

            al = New ArrayList

            ' call again to fill the buffer
            i = GetAdaptersInfo(pBuffer, sizeInfo)

            If i = 0 Then

                pTemp = pBuffer

                Do

                    ' Each entry's NextAdapterPointer points to the next entry inside the same
                    ' buffer, and 0 ends the list.
                    m = CType(Marshal.PtrToStructure(pTemp, _
                        GetType(AdapterInfo)), _
                        AdapterInfo)

                    strMac = MACInfoToString(m)

                    If Not strMac Is Nothing Then
                        al.Add(strMac)
                    End If

                    pTemp = m.NextAdapterPointer

                Loop While pTemp <> IntPtr.Zero

            End If


            ' The buffer is freed only after the walk, because every next pointer points into
            ' it.
            Marshal.FreeCoTaskMem(pBuffer)

            If Not (p Is Nothing) Then
                CodeAccessPermission.RevertAssert()
            End If

            If al.Count >= 0 Then
                ' The list is converted to a typed String array. When no adapter qualified,
                ' the array is empty.
                Return DirectCast(al.ToArray(GetType(System.String)), String())
            End If

        End If

    End Function

    ''' <summary>
    ''' IP_ADAPTER_INFO structure to map from an unmanaged code API
    ''' </summary>
    ''' <remarks></remarks>
    <StructLayout(LayoutKind.Sequential)> _
    Private Class AdapterInfo
        ''' <summary>
        ''' With sequential layout, field order and sizes must match the native
        ''' IP_ADAPTER_INFO exactly, pointers as IntPtr. Any change misplaces every field after it.
        ''' </summary>
        Public NextAdapterPointer As IntPtr
        Public ComboIndex As Integer              ' unused by us
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_ADAPTER_NAME_LENGTH + 4)> _
        Public AdapterName As String              ' unused by us
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_ADAPTER_DESCRIPTION_SIZE + 4)> _
        Public Description As String              ' this is the name of the card
        Public AddressLength As Integer
        ''' <summary>
        ''' The array always holds 8 bytes, but only the first AddressLength of them are used.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_ADAPTER_ADDRESS_LENGTH)> _
        Public Address As Byte()
        Public Index As Integer                   ' unused by us
        Public AdapterType As Integer
        Public DhcpEnabled As Integer             ' unused by us
        Public CurrentIpAddressPointer As IntPtr  ' unused by us
        Public IpAddressListNext As IntPtr        ' unused by us
        ''' <summary>
        ''' Each address and mask is a fixed 16-character ANSI field, as in the native
        ''' IP_ADDR_STRING.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public IpAddress As String                ' unused by us
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public IpMask As String                   ' unused by us
        Public IpAddressContext As Integer        ' unused by us
        Public GatewayListNext As IntPtr          ' unused by us
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public GatewayAddress As String           ' unused by us
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public GatewayMask As String              ' unused by us
        Public GatewayContext As Integer          ' unused by us
        Public DhcpServerNext As IntPtr           ' unused by us
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public DhcpServerAddress As String        ' unused by us
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public DhcpServerMask As String           ' unused by us
        Public DhcpServerContext As Integer       ' unused by us
        Public HaveWins As Integer                ' unused by us
        Public PrimaryWinsNext As IntPtr          ' unused by us
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public PrimaryWinsAddress As String       ' unused by us
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public PrimaryWinsMask As String          ' unused by us
        Public PrimaryWinsContext As Integer      ' unused by us
        Public SecondaryWinsNext As IntPtr        ' unused by us
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public SecondaryWinsAddress As String     ' unused by us
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public SecondaryWinsMask As String        ' unused by us
        Public SecondaryWinsContext As Integer    ' unused by us
        Public LeaseObtained As Integer           ' unused by us
        Public LeaseExpires As Integer            ' unused by us
    End Class

End Class

''' <summary>
''' Identifes based upon the BIOS Serial Number
''' </summary>
''' <remarks></remarks>
Friend Class BiosSerialIdentifier
    Implements ISystemIdentifier


    Public ReadOnly Property Name() As String Implements ISystemIdentifier.Name
        Get
            Return "BIOSSerial"
        End Get
    End Property

    Public ReadOnly Property Values() As String() Implements ISystemIdentifier.Values
        Get
            Dim moBios As ManagementObject
            Dim mos As New Management.ManagementObjectSearcher("SELECT * FROM Win32_BIOS")
            ' With an infinite timeout and no immediate return, the call blocks until WMI has
            ' delivered all results.
            mos.Options.Timeout = System.Management.ManagementOptions.InfiniteTimeout
            mos.Options.ReturnImmediately = False
            Dim moc As Management.ManagementObjectCollection = mos.Get

            Try
                Dim inst As Object
                For Each moBios In moc
                    inst = moBios.Item("SerialNumber")
                    If Not inst Is Nothing Then
                        Return New String() {System.Convert.ToBase64String(HashHelper.ComputeSha256(inst.ToString))}
                    End If
                Next
            Catch
            Finally
                ' The collection and the searcher are disposed on every path, including after
                ' a swallowed error.
                moc.Dispose()
                mos.Dispose()
            End Try

        End Get
    End Property

End Class

''' <summary>
''' Identifes based upon the Root Volume ID
''' </summary>
''' <remarks></remarks>
Friend Class RootVolumeIdentifier
    Implements ISystemIdentifier


    Public ReadOnly Property Name() As String Implements ISystemIdentifier.Name
        Get
            Return "RootVolumeID"
        End Get
    End Property


    Friend ReadOnly Property Values() As String() Implements ISystemIdentifier.Values
        Get
            'Assert the needed permissions only when called from within this assembly
            If System.Reflection.Assembly.GetExecutingAssembly Is System.Reflection.Assembly.GetCallingAssembly Then
                Dim p As New PermissionSet(PermissionState.None)
                p.AddPermission(New SecurityPermission(SecurityPermissionFlag.UnmanagedCode))
                p.AddPermission(New FileIOPermission(PermissionState.Unrestricted))
                p.Assert()
            End If
            Dim strRoot As String
            ' The root of the system folder, for example C:\Windows\System32 gives C:\.
            strRoot = System.IO.Directory.GetDirectoryRoot(Environment.SystemDirectory)
            Dim serNum As Integer

            ' Name buffers and sizes are passed as 0 because only the serial number is needed.
            ' A nonzero result means success.
            If GetVolumeInformation(strRoot, IntPtr.Zero, 0, serNum, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, 0) <> 0 Then
                ' Hex writes uppercase with no leading zeros, for example serial 00A1B2C3
                ' becomes A1B2C3. A negative serial gives all eight digits. Any change to this
                ' format changes the hash.
                Dim ser As String = Hex(serNum)
                Return New String() {System.Convert.ToBase64String(HashHelper.ComputeSha256(ser))}
            Else
                Return Nothing
            End If

        End Get
    End Property

    ''' <summary>
    ''' Auto picks the Unicode or ANSI entry point to suit the platform.
    ''' </summary>
    Private Declare Auto Function GetVolumeInformation Lib "kernel32" ( _
      ByVal RootPathName As String, _
      ByVal VolumeNameBuffer As IntPtr, _
      ByVal VolumeNameSize As Integer, _
      ByRef VolumeSerialNumber As Integer, _
      ByVal MaximumComponentLength As IntPtr, _
      ByVal FileSystemFlags As IntPtr, _
      ByVal FileSystemNameBuffer As IntPtr, _
      ByVal FileSystemNameSize As Integer) As Integer

End Class
