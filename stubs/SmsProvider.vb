' Stand-in for the SMS Provider (WMI through COM), which can't be had here: the classes that
' CreateObject makes for "WbemScripting.SWbemLocator" and "WScript.NetWork". A namespace is a
' Namespace element of the site description, and its instances are the elements below it: their
' attributes are the properties, their child elements arrays of embedded objects.

<ProgId("WbemScripting.SWbemLocator")>
Public Class SWbemLocator

    Public ReadOnly Property Security_ As New SWbemSecurity

    Public Function ConnectServer(ByVal sServer As String, ByVal sNamespace As String, ByVal sUser As String, ByVal sPassword As String) As SWbemServices
        Dim oNamespace = Site.Load().Elements("Namespace").FirstOrDefault(Function(e) Same(e.@Name, sNamespace))
        If oNamespace Is Nothing Then Throw New COMException("Invalid namespace " & sNamespace)
        Return New SWbemServices(oNamespace)
    End Function

End Class

Public Class SWbemSecurity
    Public Property AuthenticationLevel As Integer
End Class

<ProgId("WScript.NetWork")>
Public Class WshNetwork
    Public ReadOnly Property ComputerName As String = Environment.MachineName
End Class

Public Class SWbemServices

    Private ReadOnly moNamespace As XElement

    Public Sub New(ByVal oNamespace As XElement)
        moNamespace = oNamespace
    End Sub

    Public Function InstancesOf(ByVal sClass As String) As List(Of SWbemObject)
        Return ExecQuery("Select * from " & sClass)
    End Function

    ' WQL "Select ... from CLASS [where PROPERTY = 'VALUE' [and ...]]", compared without regard to case.
    Public Function ExecQuery(ByVal sQuery As String, Optional ByVal sLanguage As String = "WQL", Optional ByVal iFlags As Integer = 0) As List(Of SWbemObject)
        Dim oQuery = Regex.Match(sQuery, "\bfrom\s+(\w+)(?:\s+where\s+(.*))?$", RegexOptions.IgnoreCase)
        Dim oConditions = Regex.Matches(oQuery.Groups(2).Value, "(\w+)\s*=\s*'([^']*)'").Cast(Of Match)()
        Return (From e In moNamespace.Elements() Where Same(e.Name.LocalName, oQuery.Groups(1).Value)
                Let o = New SWbemObject(e)
                Where oConditions.All(Function(c) Same(o.Property(c.Groups(1).Value), c.Groups(2).Value))
                Select o).ToList()
    End Function

End Class

Public Class SWbemObject
    Inherits DynamicObject

    Private ReadOnly moElement As XElement

    Public Sub New(ByVal oElement As XElement)
        moElement = oElement
    End Sub

    Public Function [Property](ByVal sName As String) As String
        Return moElement.Attributes().FirstOrDefault(Function(a) Same(a.Name.LocalName, sName))?.Value
    End Function

    Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
        Dim oEmbedded = moElement.Elements().Where(Function(e) Same(e.Name.LocalName, binder.Name)).Select(Function(e) New SWbemObject(e)).ToList()
        result = If([Property](binder.Name), CObj(oEmbedded))
        Return result IsNot oEmbedded OrElse oEmbedded.Count > 0
    End Function

End Class
