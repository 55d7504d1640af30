Imports System.Xml

' Stands in for the license activation server (the SOAP "Activate" method of the activator web
' service that Ralnorix.MachineLicense's ActivationCaller calls). It holds no application records,
' so it signs nothing: every well-formed Activate request is refused with SigningResults
' NoSuchApplication and no document; a malformed one gets a SOAP fault. Part of the HTTP stand-in.
Public Class ActivatorStub

    Private Const ServiceNamespace As String = "http://licenseserver.example/"
    Private Const SoapNamespace As String = "http://schemas.xmlsoap.org/soap/envelope/"

    ''' <summary>
    ''' True for a POST whose SOAPAction is the activator's Activate method.
    ''' </summary>
    Public Shared Function IsActivateRequest(ByVal request As HttpStubRequest) As Boolean
        Dim action As String = request.Headers("SOAPAction")
        Return request.Method = "POST" AndAlso action IsNot Nothing AndAlso action.Trim(""""c) = ServiceNamespace & "Activate"
    End Function

    ''' <summary>
    ''' Reads the Activate call (AppName, datastream, symmetrickey) and answers it with the refusal.
    ''' </summary>
    Public Shared Function Answer(ByVal request As HttpStubRequest) As HttpStubResponse
        Dim appName As String
        Try
            Dim doc As New XmlDocument()
            doc.XmlResolver = Nothing
            doc.LoadXml(request.Body)
            Dim ns As New XmlNamespaceManager(doc.NameTable)
            ns.AddNamespace("soap", SoapNamespace)
            ns.AddNamespace("a", ServiceNamespace)
            Dim activate As XmlNode = doc.SelectSingleNode("/soap:Envelope/soap:Body/a:Activate", ns)
            If activate Is Nothing OrElse activate.SelectSingleNode("a:AppName", ns) Is Nothing OrElse _
               activate.SelectSingleNode("a:datastream", ns) Is Nothing OrElse activate.SelectSingleNode("a:symmetrickey", ns) Is Nothing Then
                Return Fault("Not an Activate request")
            End If
            appName = activate.SelectSingleNode("a:AppName", ns).InnerText
            Convert.FromBase64String(activate.SelectSingleNode("a:datastream", ns).InnerText)
            Convert.FromBase64String(activate.SelectSingleNode("a:symmetrickey", ns).InnerText)
        Catch ex As Exception When TypeOf ex Is XmlException OrElse TypeOf ex Is FormatException
            Return Fault("Malformed Activate request: " & ex.Message)
        End Try

        Console.WriteLine("Activate refused for application '" & appName & "': no such application")
        Dim body As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & _
            "<soap:Envelope xmlns:soap=""" & SoapNamespace & """><soap:Body>" & _
            "<ActivateResponse xmlns=""" & ServiceNamespace & """>" & _
            "<ActivationResult>NoSuchApplication</ActivationResult>" & _
            "</ActivateResponse></soap:Body></soap:Envelope>"
        Return New HttpStubResponse(200, "OK", "text/xml; charset=utf-8", Encoding.UTF8.GetBytes(body))
    End Function

    Private Shared Function Fault(ByVal reason As String) As HttpStubResponse
        Dim body As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & _
            "<soap:Envelope xmlns:soap=""" & SoapNamespace & """><soap:Body><soap:Fault>" & _
            "<faultcode>soap:Client</faultcode><faultstring>" & System.Security.SecurityElement.Escape(reason) & "</faultstring>" & _
            "</soap:Fault></soap:Body></soap:Envelope>"
        Return New HttpStubResponse(500, "Internal Server Error", "text/xml; charset=utf-8", Encoding.UTF8.GetBytes(body))
    End Function

End Class
