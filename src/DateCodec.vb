' Converts a Date to a Base64 string and back. Encode binary-serializes the date, passes the bytes
' with a key-derived value through HashHelper.XorBytes, and Base64-encodes the result. Decode runs
' the same steps in reverse order, using the same HashHelper calls on the key.
Option Explicit On 

Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Security

Friend Class DateCodec

    Friend Shared Function Encode(ByVal value As Date, ByVal key As String) As String
        Dim formatter As New BinaryFormatter, permissions As PermissionSet, stream As New MemoryStream, data() As Byte

        'The privilege assert avoids the security exception of running from a 
        'network drive
        permissions = New PermissionSet(System.Security.Permissions.PermissionState.None)
        permissions.AddPermission(New System.Security.Permissions.SecurityPermission _
            (System.Security.Permissions.SecurityPermissionFlag.SerializationFormatter))
        permissions.Assert()

        ' Simple style writes the assembly name without version details into the serialized data.
        formatter.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
        formatter.Serialize(stream, value)
        stream.Flush()

        data = HashHelper.XorBytes(stream.ToArray(), HashHelper.GetHashSubset(key))
        stream.Close()
        ' Base64 turns the arbitrary bytes into plain text that can be stored or passed around as
        ' a string.
        Return Convert.ToBase64String(data)
    End Function

    Friend Shared Function Decode(ByVal value As String, ByVal key As String) As Date
        Dim formatter As New BinaryFormatter, data() As Byte = _
          HashHelper.XorBytes(Convert.FromBase64String(value), HashHelper.GetHashSubset(key)), result As Date, stream As New MemoryStream(data)

        ' Restricts deserialization to System.DateTime, so any other type in the data throws a
        ' SerializationException.
        formatter.Binder = New DateOnlyBinder
        Try
            formatter.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
            result = formatter.Deserialize(stream)
        Catch ex As Exception
            formatter.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Full
            result = formatter.Deserialize(stream)
        End Try
        stream.Close()
        Return result
    End Function

    Private NotInheritable Class DateOnlyBinder
        Inherits SerializationBinder

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' Matches by full type name only, and assemblyName is ignored.
            If typeName = GetType(Date).FullName Then Return GetType(Date)
            Throw New SerializationException("Unexpected type in date data: " & typeName)
        End Function
    End Class
End Class
