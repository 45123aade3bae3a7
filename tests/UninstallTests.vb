' Each test runs the built Uninstall.exe through the README's start (stubs/start.sh) with the
' stand-ins, in a run folder of its own, and reads the log and the site as the stand-ins left it.
' One class, so that the tests, which bind the stand-ins' ports, run one at a time.
Public Class UninstallTests

    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    Private Shared ReadOnly DefaultRun As New Lazy(Of (Log As String(), Site As XElement))(Function() Run(Site()))

    Private Shared Function Site() As XElement
        Return XElement.Load(Path.Combine(Root, "stubs/site.xml"))
    End Function

    ' The log as "severity<TAB>text" lines, the intro first; and the site that the stand-ins saved.
    Private Shared Function Run(ByVal oSite As XElement, Optional ByVal oSetup As XElement = Nothing) As (Log As String(), Site As XElement)
        Dim sRun = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(sRun)
        oSite.Save(Path.Combine(sRun, "site.xml"))
        oSetup?.Save(Path.Combine(sRun, "ESSetup.xml"))
        Using p = Process.Start(New ProcessStartInfo("bash", """" & Root & "/stubs/start.sh"" site.xml .") With {.WorkingDirectory = sRun, .UseShellExecute = False, .RedirectStandardOutput = True})
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
        Dim asLog = File.ReadAllLines(Path.Combine(sRun, "Uninstall.log"))
        Return (asLog.Take(1).Concat(asLog.Skip(1).Select(Function(l) l.Substring(l.IndexOf(vbTab) + 1))).ToArray(), XElement.Load(Path.Combine(sRun, "site.xml")))
    End Function

    Private Shared Function Procedures(ByVal oSite As XElement) As String()
        Return oSite.<Database>.<Procedure>.Select(Function(p) p.@Name).ToArray()
    End Function

    Private Shared Function Items(ByVal oSite As XElement) As String()
        Return oSite.<ReportServer>.<Item>.Select(Function(i) i.@Path).ToArray()
    End Function

    Private Shared Function Starting(ByVal asLog As String(), ByVal sText As String) As String()
        Return asLog.Where(Function(l) l.StartsWith(sText)).ToArray()
    End Function

    <Fact>
    Sub LogsIntroStepsAndErrorsAtSeverity3()
        Dim oSite = Site()
        oSite.@Type = Nothing
        Dim asLog = Run(oSite).Log
        Assert.Matches("^==== Uninstall [\d.]+ started \d{4}-\d\d-\d\d \d\d:\d\d:\d\d$", asLog(0))
        Assert.StartsWith("3" & vbTab & "Error in VerifySiteServer: ", asLog(1))
        Assert.Equal({"3" & vbTab & "Not a SMS site Server"}, asLog.Skip(2))
        Assert.Contains("1" & vbTab & "This is a SMS Server", DefaultRun.Value.Log)
    End Sub

    <Fact>
    Sub StopsOnAMachineThatIsNotASiteServerAndOnACas()
        For Each sType In {"2", "8"}
            Dim oSite = Site()
            oSite.@Type = sType
            Dim oRun = Run(oSite)
            Assert.Equal({If(sType = "8", "1" & vbTab & "This is a CAS", "3" & vbTab & "Not a SMS site Server")}, oRun.Log.Skip(1))
            Assert.Equal(Procedures(Site()), Procedures(oRun.Site))
            Assert.Equal(Items(Site()), Items(oRun.Site))
        Next
    End Sub

    ' "Both" reports fit CM07 and CM12, not CM12R2. CM07's report server URL is made from the SQL
    ' server's name with https, and retried with http.
    <Fact>
    Sub TellsTheVersionsApart()
        For Each aVersion In {({"4.00.6487.2000", "6487", "CM07"}), ({"5.00.7804.1000", "7804", "CM12"})}
            Dim oSite = Site()
            oSite...<SMS_Site>.@Version = aVersion(0)
            oSite...<SMS_Site>.@BuildNumber = aVersion(1)
            Dim asLog = Run(oSite).Log
            Assert.Equal({"1" & vbTab & "This is " & aVersion(2)}, Starting(asLog, "1" & vbTab & "This is CM"))
            Assert.Equal({"1" & vbTab & "Deleting: /ConfigMgr_ABC/Ralrato Custom Reports/Client Health"}, Starting(asLog, "1" & vbTab & "Deleting: "))
            If aVersion(2) = "CM07" Then
                Assert.Contains("3" & vbTab & "Error when connecting to SRS URL: https://localhost/reportserver/ReportService2010.asmx ", Starting(asLog, "3" & vbTab & "Error when connecting")(0))
                Assert.Contains("1" & vbTab & "Trying http: http://localhost/reportserver/ReportService2010.asmx", asLog)
            End If
        Next
        Assert.Contains("1" & vbTab & "This is CM12R2", DefaultRun.Value.Log)
    End Sub

    ' A Version node missing a child means that no report is read.
    <Fact>
    Sub ReadsTheReportsThatFitTheVersion()
        Assert.Equal({"1" & vbTab & "XML File Version: 1.0", "1" & vbTab & "XML File Last Date Edited: 2026-08-01", "1" & vbTab & "XML File Last Editor: Administrator"}, Starting(DefaultRun.Value.Log, "1" & vbTab & "XML File"))
        Assert.Contains("1" & vbTab & "Report Count: 2", DefaultRun.Value.Log)
        Dim oSetup = XElement.Load(Path.Combine(Root, "src/ESSetup.xml"))
        oSetup...<Editor>.Remove()
        Dim asLog = Run(Site(), oSetup).Log
        Assert.Single(Starting(asLog, "3" & vbTab & "Error in ReadNewXMLFileFormat: "))
        Assert.Contains("1" & vbTab & "Report Count: 0", asLog)
        Assert.Empty(Starting(asLog, "1" & vbTab & "Sql Name: "))
    End Sub

    ' A report's SQL entries for another version are neither dropped nor counted, and the next
    ' report's procedures still line up. A procedure already gone is no error.
    <Fact>
    Sub DropsTheProceduresOfThoseReports()
        Dim oSite = Site()
        oSite...<Procedure>.Where(Function(p) p.@Name = "RCR_ClientHealthDetailR2").Remove()
        Dim oRun = Run(oSite)
        Assert.Contains("1" & vbTab & "Report DB: CM_ABC", oRun.Log)
        Assert.Contains("1" & vbTab & "Report Server: localhost", oRun.Log)
        Assert.Equal({"RCR_ClientHealthR2", "RCR_ClientHealthDetailR2", "RCR_SoftwareUpdatesR2"}.Select(Function(s) "1" & vbTab & "Sql Name: " & s), Starting(oRun.Log, "1" & vbTab & "Sql Name: "))
        Assert.Contains("1" & vbTab & "Successfully deleted SP's", oRun.Log)
        Assert.Empty(Starting(oRun.Log, "3"))
        Assert.Equal({"RCR_ClientHealth", "RCR_ClientHealth07", "spGetSiteInfo"}, Procedures(oRun.Site))
        ' A database server that is not found is logged for each procedure, and the reports are
        ' still deleted.
        oSite = Site()
        oSite...<SMS_SiteSystemSummarizer>.@SiteObject = oSite...<SMS_SiteSystemSummarizer>.@SiteObject.Replace("\\localhost\CM_ABC", "\\missing.invalid\CM_ABC")
        oRun = Run(oSite)
        Assert.Equal(3, Starting(oRun.Log, "3" & vbTab & "Error handler triggered in ExecuteSQLStmt: ").Length)
        Assert.Equal(Procedures(Site()), Procedures(oRun.Site))
        Assert.Equal(Items(DefaultRun.Value.Site), Items(oRun.Site))
    End Sub

    ' A report missing on the report server stops the deletes and leaves the folder.
    <Fact>
    Sub DeletesTheReportsAndTheirFolder()
        Assert.Empty(Starting(DefaultRun.Value.Log, "3"))
        Assert.Equal({"/ConfigMgr_ABC", "/ConfigMgr_ABC/Software - Companies and Products"}, Items(DefaultRun.Value.Site))
        Dim oSite = Site()
        oSite...<Item>.Where(Function(i) i.@Path.EndsWith("/Client Health")).Remove()
        Dim oRun = Run(oSite)
        Assert.Equal({"3" & vbTab & "Error in DeleteReports: The item '/ConfigMgr_ABC/Ralrato Custom Reports/Client Health' cannot be found."}, Starting(oRun.Log, "3"))
        Assert.Equal(Items(oSite), Items(oRun.Site))
    End Sub

End Class
