Imports System.Collections.Specialized
Imports System.Xml
Imports Ralnorix.MachineLicense

Namespace Global.Ralnorix.Dls.Interfaces

    ''' <summary>
    ''' Writes a new licence (a LicenseInfo document) for the application on this machine, and
    ''' validates a licence against the application's public key and this machine's fingerprint.
    ''' key is Nothing for a demo and when a document is validated.
    ''' </summary>
    Friend Class LicenseValidator
        ''' <summary>
        ''' Nothing makes CreateX509Certificate write a demo, with an ExpirationDate in place of an
        ''' InstallCode.
        ''' </summary>
        Private m_Key As LicenseKey
        Private m_ApplicationName As String
        Private m_Password As String
        ''' <summary>
        ''' Built-in identifiers, each of which may give several values; AddSystemIdentifiers
        ''' appends after them. The same list builds the fingerprint written into a new document and
        ''' the one compared in CheckDocument.
        ''' </summary>
        Private m_Identifiers As New List(Of ISystemIdentifier)(New ISystemIdentifier() { _
            New MachineNameIdentifier, New NicMacIdentifier, New BiosSerialIdentifier, New RootVolumeIdentifier})

        ''' <summary>
        ''' Written into a new document; after Validate, the document's own.
        ''' </summary>
        Public CustomData As StringDictionary
        ''' <summary>
        ''' Days added to the install time to give a demo's ExpirationDate. 0 makes a demo that
        ''' expires at the moment it is installed.
        ''' </summary>
        Public DemoExpiration As Integer

        ''' <summary>
        ''' Every Validate sets Status. The fields below are set as CheckDocument passes each step,
        ''' so after a failure only those set before it describe this document.
        ''' </summary>
        Public Status As ValidationStatus
        Public IsSignatureValid As Boolean
        Public IsDemo As Boolean
        Public IsDemoExpired As Boolean
        Public DemoDaysRemaining As Integer
        Public InstallationDate As Date
        Public ExpirationDate As Date
        Public InstallationGuid As String
        Public RuntimeKey As String

        Public Sub New(ByVal key As LicenseKey, ByVal ApplicationName As String, ByVal Password As String)
            m_Key = key
            m_ApplicationName = ApplicationName
            m_Password = Password
        End Sub

        Public Sub AddSystemIdentifiers(ByVal ids As ISystemIdentifier())
            If Not ids Is Nothing Then m_Identifiers.AddRange(ids)
        End Sub

        ''' <summary>
        ''' This machine's fingerprint: one entry for each value of each identifier. An identifier
        ''' that gives Nothing or throws adds nothing.
        ''' </summary>
        Private Function GetFingerprint() As SystemIdentifierInfo()
            ' Identifiers that throw are skipped one by one inside the loop, so one failing
            ' identifier drops only its own values.
            Dim result As New List(Of SystemIdentifierInfo)
            For Each id As ISystemIdentifier In m_Identifiers
                Try
                    Dim values() As String = id.Values
                    If values Is Nothing Then Continue For
                    For Each value As String In values
                        result.Add(New SystemIdentifierInfo(id.Name, value))
                    Next
                Catch
                End Try
            Next
            Return result.ToArray()
        End Function

        Public Function CreateX509Certificate() As XmlDocument
            Dim doc As New XmlDocument
            Dim info As XmlElement = AddElement(doc, "LicenseInfo", Nothing)
            ' A single Now serves both dates, so a demo runs exactly DemoExpiration days:
            ' installed on day 1 at 10:00 with 30 days, it expires on day 31 at 10:00.
            Dim installed As Date = Now

            AddElement(info, "ApplicationName", m_ApplicationName)
            AddElement(info, "InstallationGuid", Guid.NewGuid().ToString())
            ' Dates are encoded with the password, and CheckDocument decodes them with the same
            ' m_Password. A validator with another password fails there and reports
            ' MissingOrIncorrectApplication.
            AddElement(info, "InstallationDate", DateCodec.Encode(installed, m_Password))
            ' CheckDocument tells a demo from a full licence only by whether ExpirationDate is
            ' present.
            If m_Key Is Nothing Then
                AddElement(info, "ExpirationDate", DateCodec.Encode(installed.AddDays(DemoExpiration), m_Password))
            Else
                AddElement(info, "InstallCode", m_Key.InstallCode)
            End If

            ' Each fingerprint entry becomes an Identifier element with Name and Value attributes.
            ' CheckDocument reads these back for the system match.
            Dim ids As XmlElement = AddElement(info, "SystemIdentifiers", Nothing)
            For Each id As SystemIdentifierInfo In GetFingerprint()
                AddPair(ids, "Identifier", id.Name, id.Value)
            Next

            ' The CustomData element is always written, and it is empty when no data is set.
            Dim data As XmlElement = AddElement(info, "CustomData", Nothing)
            If Not CustomData Is Nothing Then
                For Each key As String In CustomData.Keys
                    AddPair(data, "Item", key, CustomData(key))
                Next
            End If
            Return doc
        End Function

        Public Sub Validate(ByVal doc As XmlDocument, ByVal PublicKey As String, ByVal RequireSignature As Boolean, ByVal DemoRequireInternet As Boolean)
            Status = CheckDocument(doc, PublicKey, RequireSignature, DemoRequireInternet)
        End Sub

        ''' <summary>
        ''' The first failure wins. A signed document's licence is the LicenseInfo inside its
        ''' signature.
        ''' </summary>
        Private Function CheckDocument(ByVal doc As XmlDocument, ByVal PublicKey As String, ByVal RequireSignature As Boolean, ByVal DemoRequireInternet As Boolean) As ValidationStatus
            Dim info As XmlElement = doc.DocumentElement

            ' The key is checked before anything else, so a malformed key gives InvalidCertificate
            ' even for an unsigned document.
            If Not LicenseKeyVerifier.IsValidRsaKey(PublicKey) Then Return ValidationStatus.InvalidCertificate

            ' An element named Signature anywhere in the document triggers signature verification.
            ' An unsigned document gets past this step only when RequireSignature is False.
            If doc.GetElementsByTagName("Signature").Count > 0 Then
                If LicenseKeyVerifier.VerifyDocumentSignature(PublicKey, doc, info) <> LicenseKeyVerifier.VerifyDocResults.Success Then
                    Return ValidationStatus.SignatureVerificationError
                End If
                IsSignatureValid = True
            ElseIf RequireSignature Then
                Return ValidationStatus.SignatureVerificationError
            End If

            Try
                ' ReadText returns Nothing for a missing element, and Nothing compared with a name
                ' counts as unequal, so a missing ApplicationName fails here.
                If info.Name <> "LicenseInfo" OrElse ReadText(info, "ApplicationName") <> m_ApplicationName Then
                    Return ValidationStatus.MissingOrIncorrectApplication
                End If
                ' New Guid throws on missing or malformed text, which the Catch turns into
                ' MissingOrIncorrectApplication. ToString gives the GUID in one standard form for
                ' the runtime key.
                InstallationGuid = New Guid(ReadText(info, "InstallationGuid")).ToString()
                InstallationDate = DateCodec.Decode(ReadText(info, "InstallationDate"), m_Password)
                IsDemo = Not info("ExpirationDate") Is Nothing
                If IsDemo Then ExpirationDate = DateCodec.Decode(ReadText(info, "ExpirationDate"), m_Password)

                ' The document's own data replaces whatever was set. A duplicate Item Name makes
                ' StringDictionary.Add throw, which also ends in MissingOrIncorrectApplication.
                CustomData = New StringDictionary
                For Each item As XmlElement In info.SelectNodes("CustomData/Item")
                    CustomData.Add(item.GetAttribute("Name"), item.GetAttribute("Value"))
                Next
            Catch
                Return ValidationStatus.MissingOrIncorrectApplication
            End Try

            ' A full licence's InstallCode is rechecked against the password. A missing element
            ' passes Nothing to LicenseKey, which leaves it invalid, so the result is
            ' MissingInstallKey.
            If Not IsDemo AndAlso Not New LicenseKey(ReadText(info, "InstallCode"), m_Password).IsValid Then
                Return ValidationStatus.MissingInstallKey
            End If

            ' Stored identifiers are compared with a fresh fingerprint. SystemMatch applies the
            ' demo or installation rules for this application name.
            Dim licensed As New List(Of SystemIdentifierInfo)
            For Each id As XmlElement In info.SelectNodes("SystemIdentifiers/Identifier")
                licensed.Add(New SystemIdentifierInfo(id.GetAttribute("Name"), id.GetAttribute("Value")))
            Next
            If IsDemo Then
                If Not SystemMatch.CheckDemoMatch(m_ApplicationName, licensed.ToArray(), GetFingerprint()) Then Return ValidationStatus.IncorrectSystem
            ElseIf Not SystemMatch.CheckInstallationMatch(m_ApplicationName, licensed.ToArray(), GetFingerprint()) Then
                Return ValidationStatus.IncorrectSystem
            End If

            ' The local clock is used unless a demo requires internet time. Then only a network
            ' answer within 150 ms counts, and any failure gives DemoNoInternetDate. ToLocalTime
            ' brings it to the same kind of time as Now.
            Dim current As Date = Now
            If IsDemo Then
                If DemoRequireInternet Then
                    Try
                        current = New NetworkTimeClient().GetNetworkTime(150).ToLocalTime()
                    Catch
                        Return ValidationStatus.DemoNoInternetDate
                    End Try
                End If
                IsDemoExpired = current > ExpirationDate
                ' Partial days round up and past dates clamp to 0. Expiry 10 days 2 hours ahead
                ' gives TotalDays 10.08, so 11 days remain; expiry 3 hours ago gives -0.125, so 0
                ' remain.
                DemoDaysRemaining = CInt(Math.Max(0, Math.Ceiling((ExpirationDate - current).TotalDays)))
            End If

            If IsSignatureValid Then
                ' A signed licence's runtime key carries the document's InstallationSignature
                ' text. A missing element concatenates as empty.
                RuntimeKey = "S," & InstallationGuid & "," & ReadText(info, "InstallationSignature")
            Else
                ' The unsigned "D" key is the GUID's ASCII bytes XORed with GetHashSubset of the
                ' password, in Base64. The settings test builds this same form and passes it to
                ' VerifyRuntimeKey.
                RuntimeKey = "D," & InstallationGuid & "," & Convert.ToBase64String( _
                    HashHelper.XorBytes(HashHelper.GetAsciiBytes(InstallationGuid), HashHelper.GetHashSubset(m_Password)))
            End If
            Return ValidationStatus.Success
        End Function

        Private Shared Function AddElement(ByVal parent As XmlNode, ByVal name As String, ByVal text As String) As XmlElement
            ' The parent may be the document itself, whose OwnerDocument is Nothing, so the
            ' document is taken directly in that case.
            Dim doc As XmlDocument = If(TypeOf parent Is XmlDocument, DirectCast(parent, XmlDocument), parent.OwnerDocument)
            Dim element As XmlElement = doc.CreateElement(name)
            ' Nothing as text leaves the element empty, which is how container elements such as
            ' SystemIdentifiers are made.
            If Not text Is Nothing Then element.InnerText = text
            parent.AppendChild(element)
            Return element
        End Function

        Private Shared Sub AddPair(ByVal parent As XmlElement, ByVal tag As String, ByVal name As String, ByVal value As String)
            Dim element As XmlElement = AddElement(parent, tag, Nothing)
            element.SetAttribute("Name", name)
            element.SetAttribute("Value", value)
        End Sub

        Private Shared Function ReadText(ByVal parent As XmlElement, ByVal name As String) As String
            ' The indexer gives the first child element of that name or Nothing. That lets callers
            ' tell a missing element from an empty one.
            If parent(name) Is Nothing Then Return Nothing
            Return parent(name).InnerText
        End Function
    End Class

End Namespace
