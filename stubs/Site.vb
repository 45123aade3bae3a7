' The site description that all stand-ins share: site.xml beside this assembly (an example ships in
' stubs/). Started as a program, this assembly runs the SQL Server and Reporting Services stand-ins,
' which save what remains in site.xml after each change.
Module Site

    Private ReadOnly msPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "site.xml")

    Function Load() As XElement
        Return XElement.Load(msPath)
    End Function

    Sub Save(ByVal oSite As XElement)
        oSite.Save(msPath)
    End Sub

    Function Same(ByVal sA As String, ByVal sB As String) As Boolean
        Return String.Equals(sA, sB, StringComparison.OrdinalIgnoreCase)
    End Function

    Sub Main()
        Dim oSite = Load()
        SqlServer.Start(oSite)
        ReportServer.Start(oSite)
        Console.WriteLine("Listening")
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
