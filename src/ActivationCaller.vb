' Wraps a SOAP web service client so that its one Activate operation can be called like a local
' method. Activate sends an application name and two byte arrays as base64 elements in wrapped
' document-literal form. It gets back a byte array, and it also gets an updated SigningResults
' through its by-reference argument.
Option Strict On
Option Explicit On 

Imports System.Xml.Serialization
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Runtime.InteropServices

<System.Web.Services.WebServiceBindingAttribute(Name:="ActivatorSoap", [Namespace]:="http://activation.example/")> _
Public Class ActivationCaller
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    Public Sub New()
        MyBase.New()
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://activation.example/Activate", RequestNamespace:="http://activation.example/", ResponseNamespace:="http://activation.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
Public Function Activate(ByVal AppName As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal datastream() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal symmetrickey() As Byte, ByRef ActivationResult As SigningResults) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
        Dim results() As Object = Me.Invoke("Activate", New Object() {AppName, datastream, symmetrickey, ActivationResult})
        ' Invoke puts the response's return value first and the by-reference arguments after it,
        ' so index 1 holds the updated ActivationResult and index 0 holds the returned bytes.
        ActivationResult = CType(results(1), SigningResults)
        Return CType(results(0), Byte())
    End Function

End Class
