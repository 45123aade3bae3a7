' Stand-in for Reporting Services, which can't be had here: an HTTP SOAP server at the Uri of the
' site description's ReportServer element, with ReportService2010.asmx below it, holding the report
' server's catalog (its Item paths). GetSystemPermissions answers the Permission elements; DeleteItem
' removes the item and all below it, or answers a SOAP fault when nothing is there.
Module ReportServer

    Private ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly Rs As XNamespace = "http://schemas.microsoft.com/sqlserver/reporting/2010/03/01/ReportServer"

    Sub Start(ByVal oSite As XElement)
        Dim oUri As New Uri(oSite.Element("ReportServer").@Uri)
        ' This listener takes anonymous requests, so any credentials pass, unlike Reporting
        ' Services, which by default asks for Windows authentication.
        Dim oListener As New HttpListener
        oListener.Prefixes.Add(oUri.GetLeftPart(UriPartial.Authority) & "/")
        oListener.Start()
        Call New Thread(Sub()
                            Do
                                Serve(oListener.GetContext(), oSite, oUri.AbsolutePath & "/ReportService2010.asmx")
                            Loop
                        End Sub).Start()
    End Sub

    Private Sub Serve(ByVal oContext As HttpListenerContext, ByVal oSite As XElement, ByVal sEndpoint As String)
        Dim oServer = oSite.Element("ReportServer")
        Dim oResponse = oContext.Response
        If Not Same(oContext.Request.Url.AbsolutePath, sEndpoint) Then
            oResponse.StatusCode = 404
            oResponse.Close()
            Return
        End If
        Dim oCall = XElement.Load(oContext.Request.InputStream).Element(Soap + "Body").Elements().First()
        Dim oAnswer As XElement
        If oCall.Name = Rs + "GetSystemPermissions" Then
            ' This stub answers the site's fixed list to every caller, where Reporting Services
            ' answers the calling user's permissions.
            oAnswer = New XElement(Rs + "GetSystemPermissionsResponse", New XElement(Rs + "Permissions",
                oServer.Elements("Permission").Select(Function(p) New XElement(Rs + "string", p.Value))))
        ElseIf oCall.Name = Rs + "DeleteItem" Then
            Dim sPath = oCall.Element(Rs + "ItemPath").Value
            SyncLock oSite
                Dim oItems = oServer.Elements("Item").Where(Function(i) Same(i.@Path, sPath) OrElse i.@Path.StartsWith(sPath & "/", StringComparison.OrdinalIgnoreCase)).ToList()
                If oItems.Any(Function(i) Same(i.@Path, sPath)) Then
                    oItems.Remove()
                    Site.Save(oSite)
                    oAnswer = New XElement(Rs + "DeleteItemResponse")
                Else
                    oAnswer = Fault("The item '" & sPath & "' cannot be found.")
                End If
            End SyncLock
        Else
            oAnswer = Fault("The stand-in has no method " & oCall.Name.LocalName & ".")
        End If
        oResponse.StatusCode = If(oAnswer.Name = Soap + "Fault", 500, 200)
        oResponse.ContentType = "text/xml; charset=utf-8"
        Dim abBody = Encoding.UTF8.GetBytes(New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap), New XElement(Soap + "Body", oAnswer)).ToString())
        oResponse.OutputStream.Write(abBody, 0, abBody.Length)
        oResponse.Close()
    End Sub

    Private Function Fault(ByVal sMessage As String) As XElement
        Return New XElement(Soap + "Fault", New XElement("faultcode", "soap:Client"), New XElement("faultstring", sMessage))
    End Function

End Module
