Imports System.Web.Services
Imports System.Web.Services.Protocols

<System.Web.Services.WebServiceBindingAttribute(Name:="ActivatorSoap", [Namespace]:="http://licenseserver.example/")> _
Public Class ActivationCaller
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    ''' <summary>
    ''' The SOAP action and wrapped literal style send one Activate element whose children are the
    ''' parameters, with both byte arrays carried as base64 text.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://licenseserver.example/Activate", RequestNamespace:="http://licenseserver.example/", ResponseNamespace:="http://licenseserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function Activate(ByVal AppName As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal datastream() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal symmetrickey() As Byte, ByRef ActivationResult As SigningResults) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
        ' Invoke returns the service's return value at index 0, followed by each ByRef parameter
        ' in declared order, so the updated ActivationResult comes back at index 1.
        Dim results() As Object = Me.Invoke("Activate", New Object() {AppName, datastream, symmetrickey, ActivationResult})
        ActivationResult = CType(results(1), SigningResults)
        ' Index 0 holds the returned byte array.
        Return CType(results(0), Byte())
    End Function

End Class
