' Web Reference to Reporting Services' ReportingService2010 SOAP endpoint (document/literal): the two
' methods that this program calls. Url and Credentials are SoapHttpClientProtocol's.
Namespace ReportService2010

    <WebServiceBinding(Name:="ReportingService2010Soap", [Namespace]:=ReportingService2010.Ns)>
    Public Class ReportingService2010
        Inherits SoapHttpClientProtocol

        Public Const Ns As String = "http://schemas.microsoft.com/sqlserver/reporting/2010/03/01/ReportServer"

        <SoapDocumentMethod(Ns & "/GetSystemPermissions", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Function GetSystemPermissions() As <XmlArray("Permissions")> String()
            Return Invoke("GetSystemPermissions", New Object() {})(0)
        End Function

        <SoapDocumentMethod(Ns & "/DeleteItem", RequestNamespace:=Ns, ResponseNamespace:=Ns)>
        Public Sub DeleteItem(ByVal ItemPath As String)
            Invoke("DeleteItem", New Object() {ItemPath})
        End Sub

    End Class

End Namespace
