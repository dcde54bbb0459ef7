Imports System.Text
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Permissions


Friend Class HashHelper

    ''' <summary>
    ''' Returns 128 bits of the SHA-1 hash, starting at byte 2
    ''' </summary>
    ''' <param name="str">The string to hash</param>
    ''' <returns>16 bytes taken from the hash</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetHashSubset(ByVal str As String) As Byte()
        Dim Result(15) As Byte
        Dim OutputBytes As Byte() = ComputeSha1(str)
        ' SHA-1 gives 20 bytes. Bytes 2 to 17 are kept, and bytes 0, 1, 18 and 19 are dropped.
        Array.Copy(OutputBytes, 2, Result, 0, 16)
        Return Result
    End Function


    Friend Shared Function ComputeSha1(ByVal str As String) As Byte()
        Dim sha1 As New Security.Cryptography.SHA1Managed()
        ' Encoding.ASCII replaces every non-ASCII character with '?'. Strings that differ only
        ' in such characters therefore hash to the same value.
        sha1.ComputeHash(GetAsciiBytes(str))
        ' Hash is read before Clear, which releases the hash object.
        ComputeSha1 = sha1.Hash
        sha1.Clear()
    End Function

    Friend Shared Function ComputeSha256(ByVal str As String) As Byte()
        Dim sha256 As New Security.Cryptography.SHA256Managed()
        sha256.ComputeHash(GetAsciiBytes(str))
        ComputeSha256 = sha256.Hash
        sha256.Clear()
    End Function

    Friend Shared Function IsFrenchUi() As Boolean
        Static IsFrench As Boolean
        Static FrenchInited As Boolean
        ' The result is computed once per process and never refreshed.
        If Not FrenchInited Then
            FrenchInited = True
            ' InstalledUICulture is the language the OS was installed with, not the current
            ' thread's UI culture.
            Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.InstalledUICulture
            If ci.TwoLetterISOLanguageName = "fr" Then
                IsFrench = True
                Return True
            End If
        Else
            Return IsFrench
        End If
    End Function

    Friend Shared Function GetAsciiBytes(ByVal str As String) As Byte()
        GetAsciiBytes = System.Text.Encoding.ASCII.GetBytes(str)
    End Function

    Friend Shared Function GetAsciiString(ByVal bytes As Byte()) As String
        GetAsciiString = System.Text.Encoding.ASCII.GetString(bytes)
    End Function

    ''' <summary>
    ''' Returns a new array holding each byte of data XORed with key, the key repeated
    ''' </summary>
    Friend Shared Function XorBytes(ByVal data As Byte(), ByVal key As Byte()) As Byte()
        Dim Result(data.Length - 1) As Byte
        For i As Integer = 0 To data.Length - 1
            Result(i) = data(i) Xor key(i Mod key.Length)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Returns the document's bytes XORed with key, first making a random 16-byte key when
    ''' key is Nothing
    ''' </summary>
    Friend Shared Function XorDocument(ByVal doc As System.Xml.XmlDocument, ByRef key As Byte()) As Byte()
        If key Is Nothing Then
            ReDim key(15)
            Dim rng As New RNGCryptoServiceProvider
            rng.GetBytes(key)
        End If
        Dim stream As New IO.MemoryStream
        doc.Save(stream)
        Return XorBytes(stream.ToArray(), key)
    End Function


End Class
