Imports System.Xml
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml

''' <summary>
''' RSA helpers used to encrypt keys and verify signatures and signed documents
''' </summary>
''' <remarks></remarks>
Friend Class LicenseKeyVerifier

    ''' <summary>
    ''' Results of a signed document verification
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum VerifyDocResults
        Success = 0
        MissingSignature = 1
        SignatureVerificationFailure = 2
    End Enum

    ''' <summary>
    ''' Crypto provider parameters using the machine key store
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Function GetCspParameters() As CspParameters
        Dim cp As New CspParameters
        ' The machine key store lets the provider work when no user profile is loaded, for
        ' example in a service.
        cp.Flags = CspProviderFlags.UseMachineKeyStore
        Return cp
    End Function

    ''' <summary>
    ''' Processes the document with a symmetric key and encrypts that key with the
    ''' given RSA public key. If the key can't be encrypted, no key is returned.
    ''' </summary>
    ''' <param name="publicKey">The RSA public key as XML</param>
    ''' <param name="doc">The document to process</param>
    ''' <param name="symmetricKey">Receives the encrypted symmetric key, or Nothing if it can't be encrypted</param>
    ''' <param name="key">The symmetric key</param>
    ''' <returns>The processed document data</returns>
    ''' <remarks></remarks>
    Public Shared Function EncryptSymmetricKey(ByVal publicKey As String, ByVal doc As XmlDocument, _
        ByRef symmetricKey As Byte(), ByRef key As Byte()) As Byte()

        Dim docData As Byte() = HashHelper.XorDocument(doc, key)
        Try
            Dim rsa As New RSACryptoServiceProvider(GetCspParameters())
            rsa.FromXmlString(publicKey)
            ' False selects PKCS#1 v1.5 padding. The key must then be at most the modulus size
            ' minus 11 bytes, for example 117 bytes for a 1024-bit RSA key.
            symmetricKey = rsa.Encrypt(key, False)
            rsa.Clear()
        Catch ex As Exception
            ' A failure here is not reported. The caller must check symmetricKey for Nothing,
            ' because docData is still returned.
            symmetricKey = Nothing
        End Try
        Return docData
    End Function

    ''' <summary>
    ''' Checks that the string holds a valid RSA key
    ''' </summary>
    ''' <param name="key">The RSA key as XML</param>
    ''' <returns>True if the key could be loaded</returns>
    ''' <remarks></remarks>
    Friend Shared Function IsValidRsaKey(ByVal key As String) As Boolean
        ' The provider is built outside the Try. Only a failure to parse the key gives False;
        ' a provider failure propagates.
        Dim rsa As New RSACryptoServiceProvider(GetCspParameters())
        Try
            rsa.FromXmlString(key)
            rsa.Clear()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Verifies an RSA SHA-1 signature of a Guid
    ''' </summary>
    ''' <param name="publicKey">The RSA public key as XML</param>
    ''' <param name="signature">The Base64 signature</param>
    ''' <param name="id">The signed Guid</param>
    ''' <returns>True if the signature is valid</returns>
    ''' <remarks></remarks>
    Public Shared Function VerifySignature(ByVal publicKey As String, ByVal signature As String, _
        ByVal id As Guid) As Boolean

        Dim rsa As RSACryptoServiceProvider = Nothing
        Dim sigBytes As Byte()
        Try
            rsa = New RSACryptoServiceProvider(GetCspParameters())
            rsa.FromXmlString(publicKey)
            sigBytes = Convert.FromBase64String(signature)
            ' The signed data is the 16 bytes of Guid.ToByteArray, not the Guid's text. Its
            ' first three groups are little-endian, so the signer must hash exactly these
            ' bytes.
            Return rsa.VerifyData(id.ToByteArray(), New SHA1Managed, sigBytes)
        Catch ex As Exception
            ' Bad Base64, a bad key and a wrong signature all give False alike.
            Return False
        Finally
            If Not rsa Is Nothing Then
                rsa.Clear()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Verifies the XML signature of the document and returns the signed license data
    ''' </summary>
    ''' <param name="publicKey">The RSA public key as XML</param>
    ''' <param name="doc">The signed document</param>
    ''' <param name="licenseInfo">Receives a LicenseInfo element with the signed content</param>
    ''' <returns>The verification result</returns>
    ''' <remarks></remarks>
    Public Shared Function VerifyDocumentSignature(ByVal publicKey As String, ByVal doc As XmlDocument, _
        ByRef licenseInfo As XmlElement) As VerifyDocResults

        Dim rsa As RSACryptoServiceProvider = Nothing
        Dim sigElement As XmlElement
        Dim valid As Boolean

        Try
            Dim signed As SignedXml
            Dim nodes As XmlNodeList
            Dim idx As Integer

            ' Only the first Signature element in the whole document is used. Item(0) is
            ' Nothing when there is none.
            sigElement = DirectCast(doc.GetElementsByTagName("Signature").Item(0), XmlElement)
            If sigElement Is Nothing Then
                Return VerifyDocResults.MissingSignature
            End If
            signed = New SignedXml(doc)
            signed.LoadXml(sigElement)
            rsa = New RSACryptoServiceProvider(GetCspParameters())
            rsa.FromXmlString(publicKey)
            Try
                ' The check uses only the supplied public key, whatever key information the
                ' document itself carries.
                valid = signed.CheckSignature(rsa)
                If Not valid Then
                    Return VerifyDocResults.SignatureVerificationFailure
                End If
            Catch cex As CryptographicException
                Return VerifyDocResults.SignatureVerificationFailure
            End Try

            ' licenseInfo is set only after the signature check passes. On earlier failures
            ' the caller's variable is left untouched.
            licenseInfo = doc.CreateElement("LicenseInfo")
            ' The license data is read from the first Object element inside the signature. If
            ' that element is missing, Item(0) is Nothing and the Catch below reports a
            ' verification failure.
            nodes = sigElement.GetElementsByTagName("Object").Item(0).ChildNodes
            For idx = 0 To nodes.Count - 1
                ' Clones are attached to a new element that is not inserted into the document,
                ' so the signed document itself is not changed.
                licenseInfo.AppendChild(nodes(idx).Clone())
            Next
        Catch ex As Exception
            Return VerifyDocResults.SignatureVerificationFailure
        Finally
            If Not rsa Is Nothing Then
                rsa.Clear()
            End If
        End Try

        Return VerifyDocResults.Success
    End Function

End Class
