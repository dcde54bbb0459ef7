' STAND-IN: a licence server's activator.asmx for the library's tests and example, since no
' licence server can be had here. It has no applications registered, so it refuses every SOAP
' 1.1 Activate request with NoSuchApplication. It holds no key and signs nothing.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml

Public Class LicenseServer
    Private Const ActivationNamespace As String = "http://activation.example/"

    ''' <summary>
    ''' Answers on a background thread until the returned listener is stopped.
    ''' </summary>
    Public Shared Function Start(ByVal port As Integer) As HttpListener
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim worker As New Thread(Sub() Serve(listener))
        worker.IsBackground = True
        worker.Start()
        Return listener
    End Function

    Private Shared Sub Serve(ByVal listener As HttpListener)
        Do
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch
                Exit Sub
            End Try
            Try
                Dim request As New XmlDocument
                request.Load(context.Request.InputStream)
                Dim names As New XmlNamespaceManager(request.NameTable)
                names.AddNamespace("a", ActivationNamespace)
                Dim app As XmlNode = request.SelectSingleNode("//a:Activate/a:AppName", names)
                If context.Request.HttpMethod <> "POST" OrElse app Is Nothing Then Throw New InvalidDataException("not an Activate request")

                Console.WriteLine("refused the activation of application '{0}': NoSuchApplication", app.InnerText)
                ' ActivateResult is left out, so the client receives Nothing
                Dim body As Byte() = Encoding.UTF8.GetBytes( _
                    "<?xml version=""1.0"" encoding=""utf-8""?>" & _
                    "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & _
                    "<ActivateResponse xmlns=""" & ActivationNamespace & """><ActivationResult>NoSuchApplication</ActivationResult></ActivateResponse>" & _
                    "</soap:Body></soap:Envelope>")
                context.Response.ContentType = "text/xml; charset=utf-8"
                context.Response.OutputStream.Write(body, 0, body.Length)
            Catch ex As Exception
                context.Response.StatusCode = 400
            End Try
            context.Response.Close()
        Loop
    End Sub
End Class
