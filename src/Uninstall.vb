' Uninstalls the stored procedures and Reporting Services reports that ESSetup.xml lists for an
' SMS site. Main first checks the registry to confirm the machine is a site server. A WMI
' connection to the site's SMS provider then supplies the site version, site code, site database
' location and report server settings, all kept in module fields. RunUninstall reads the XML into
' the global report and SQL arrays, keeping only entries for the detected version, and the delete
' steps then walk those arrays. Each step reads fields set by earlier ones, so the steps must run
' in the order RunUninstall calls them.
Imports System
Imports System.Web.Services
Imports System.Data
Imports System.Data.sqlclient
Imports System.Runtime.InteropServices.Marshal
Imports System.Net
Imports System.Xml
Imports Microsoft.win32

Module Uninstall
    ''' <summary>
    ''' Site-namespace WMI connection set in DetermineSCCMVersion; GetBaseFolder and GetDatabaseName
    ''' query through it later, so it must be set before they run.
    ''' </summary>
    Private moWMIConnection As Object
    Private mbSiteServer As Boolean
    ''' <summary>
    ''' CM07, CM12 or CM12R2 as set by DetermineSCCMVersion; ReadReports uses it to decide which
    ''' reports and SQL entries to keep.
    ''' </summary>
    Private msSCCMVer As String
    ''' <summary>
    ''' Site code of the provider marked for the local site, spliced into the WQL filters of
    ''' GetBaseFolder and GetDatabaseName.
    ''' </summary>
    Private msSiteCode As String
    Private msFileName As String
    ''' <summary>
    ''' Server name parsed by GetDatabaseName; used by ExecuteSQLStmt's connection string and, for
    ''' CM07, to build the report server URL.
    ''' </summary>
    Private msServer As String
    Private msDB As String
    Private msConnectionString As String
    Private msSRSFolder As String
    Private msReportServerURI As String
    Private msSRSConnect As String

    ''' <summary>
    ''' ExecQuery flag that makes the call return at once, with results fetched as the set is
    ''' enumerated.
    ''' </summary>
    Private Const wbemFlagReturnImmediately As Integer = &H10
    Dim moSQLConn As sqlclient.SqlConnection = Nothing
    Dim moSQLCmd As sqlclient.SqlCommand = Nothing
    ''' <summary>
    ''' Web service proxy configured by SetSRSCredentials (URL and credentials) and then used by
    ''' DeleteReports.
    ''' </summary>
    Private oRS2010 As New ReportService2010.ReportingService2010
    ''' <summary>
    ''' Document shared by ReadVersion and ReadReports; m_node is reused as the loop variable in
    ''' both.
    ''' </summary>
    Private m_xmld As XmlDocument = New XmlDocument()
    Private m_nodelist As XmlNodeList
    Private m_node As XmlNode


    Sub Main()

        GetLogFilePath()
        AddIntroToLogFile()
        'read if this is a site server
        VerifySiteServer()

        If Not mbSiteServer Then
            Exit Sub
        End If

        ' The version must be known before RunUninstall reads the XML, because ReadReports filters
        ' every entry by msSCCMVer.
        DetermineSCCMVersion()

        RunUninstall()

    End Sub


    Sub RunUninstall()

        AddLine("Uninstalling: " & msFileName)
        ' GetXMLFileName must run before ReadXMLFile, which loads msFileName. DeleteSPs runs
        ' GetDatabaseName, and SetSRSCredentials needs its msServer for CM07 URLs, so DeleteSPs
        ' must come before DeleteReports.
        GetXMLFileName()
        'Read xml file to determine which stored procedures to delete
        ReadXMLFile()
        'delete all of the stored procedures 
        DeleteSPs()

        'delete all of the reports from SRS
        DeleteReports()

        If gbUninstallMOFEdit Then
            DeleteMOF()
        End If

        AddLine("Uninstall completed.")

        ' Ends the process with exit code 0, whatever errors the earlier steps logged.
        System.Environment.Exit(0)


    End Sub



    Sub VerifySiteServer()
        'Read registry to verify this site server/CAS is a SMS site server

        Dim iType As Integer
        ' The Setup key is looked up in the 32-bit registry view first and in the 64-bit view only
        ' when absent there; if both lack it, the null key throws and the catch leaves
        ' mbSiteServer False.
        Try
            Dim oReg As RegistryKey
            oReg = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32) '32bit
            oReg = oReg.OpenSubKey("SOFTWARE\Microsoft\SMS\Setup")
            If Not oReg Is Nothing Then
                iType = oReg.GetValue("Type")
            Else
                oReg = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64) '64bit
                oReg = oReg.OpenSubKey("SOFTWARE\Microsoft\SMS\Setup")
                iType = oReg.GetValue("Type")
            End If

            ' Type 1 sets mbSiteServer. Type 8 is only logged, leaving mbSiteServer False so Main
            ' returns without uninstalling. Any other value ends the process at once with code 0.
            If iType = "1" Then
                AddLine("This is a SMS Server")
                mbSiteServer = True
            ElseIf iType = "8" Then
                AddLine("This is a CAS")
            Else
                AddLine("Not a SMS site Server", 3)
                mbSiteServer = False

                System.Environment.Exit(0)
            End If
        Catch ex As Exception
            AddLine("Error in VerifySiteServer: " & ex.Message, 3)
            AddLine("Not a SMS site Server", 3)
            mbSiteServer = False
        End Try


    End Sub

    Private Sub DetermineSCCMVersion()
        Dim sQuery As String = ""
        Dim oWbemObjectSet As Object = Nothing
        Dim sCMVersion As String = ""

        ' If ConnectToWMI returns an empty string, the late-bound ExecQuery below throws, and the
        ' catch logs it with msSCCMVer left unset.
        moWMIConnection = ConnectToWMI("", "", "")
        Try
            Dim oWbemObject As Object

            'See if it is Cm07
            sQuery = "Select Version from sms_site"
            oWbemObjectSet = moWMIConnection.ExecQuery(sQuery, , _
                     wbemFlagReturnImmediately)

            ' Each loop keeps the value of the last instance returned.
            For Each oWbemObject In oWbemObjectSet
                sCMVersion = oWbemObject.version
            Next
            If sCMVersion = "" Then
                'not CM07 see if this is a CM12 site or a child in a CM12 hierarchy
                sQuery = "Select version from sms_siteandsubsites"
                oWbemObjectSet = moWMIConnection.ExecQuery(sQuery, , _
                         wbemFlagReturnImmediately)
                For Each oWbemObject In oWbemObjectSet
                    sCMVersion = oWbemObject.version
                Next
            End If
            ' Only the leading digit is tested: a version starting with 4 is CM07, one starting
            ' with 5 needs the build number, and any other leaves msSCCMVer unset. An empty
            ' version makes Substring throw into the catch.
            Select Case sCMVersion.Substring(0, 1)
                Case "4"
                    msSCCMVer = "CM07"
                    AddLine("This is CM07")
                Case "5"
                    'Need to get build number to see if this is 2012 or 2012R2
                    sQuery = "Select BuildNumber from sms_site"
                    oWbemObjectSet = moWMIConnection.ExecQuery(sQuery, , _
                             wbemFlagReturnImmediately)
                    For Each oWbemObject In oWbemObjectSet
                        sCMVersion = oWbemObject.buildnumber
                    Next
                    If IsNumeric(sCMVersion) Then
                        ' Builds above 7804 count as CM12R2: build 7958 gives CM12R2 and 7711
                        ' gives CM12. A non-numeric build leaves msSCCMVer unset.
                        If CInt(sCMVersion) > 7804 Then
                            AddLine("This is CM12R2")
                            msSCCMVer = "CM12R2"
                        Else
                            AddLine("This is CM12")
                            msSCCMVer = "CM12"
                        End If
                    End If

            End Select


        Catch ex As Exception
            AddLine("Error in DetermineSCCMVersion: " & ex.Message, 3)

        End Try

    End Sub
    Function ConnectToWMI(ByVal server, ByVal userName, ByVal userPassword)

        ' On Error Resume Next lets each failure fall through. Err.Number is checked after each
        ' ConnectServer, and the function returns either a site-namespace connection or an empty
        ' string.
        On Error Resume Next
        Dim locWbemLocator, netWork, result, instancesOfRet, instance
        locWbemLocator = CreateObject("WbemScripting.SWbemLocator")
        locWbemLocator.Security_.AuthenticationLevel = 6 'WbemAuthenticationLevelPktPrivacy (constant to increase security of the WMI connection)
        netWork = CreateObject("WScript.NetWork")

        If UCase(netWork.ComputerName) = UCase(server) Then
            userName = "smsdomain\administrator" 'Default value
            userPassword = "password"                'Default value
            server = "\\sgsServer"        'Default value
        End If
        'Connection to WMI
        'InnerFunction to connect to SMS Provider
        result = locWbemLocator.ConnectServer(server, "root\sms", userName, userPassword)
        If Err.Number Then
            AddLine("Couldn't connect: " & Err.Description)
            ConnectToWMI = ""
        Else
            ' The first provider location marked ProviderForLocalSite is used: the function
            ' reconnects to that machine's root\sms\site_<code> namespace and records the code in
            ' msSiteCode. If none is marked, an empty string is returned.
            instancesOfRet = result.InstancesOf("SMS_ProviderLocation")
            For Each instance In instancesOfRet
                If instance.ProviderForLocalSite = True Then
                    'Connect to the provider...
                    result = locWbemLocator.ConnectServer(instance.Machine, "root\sms\site_" & instance.SiteCode, userName, userPassword)
                    msSiteCode = instance.sitecode
                    If Err.Number Then
                        AddLine("Couldn't connect:" & Err.Description)
                        ConnectToWMI = ""
                        Exit Function
                    End If
                    ConnectToWMI = result
                    Exit Function
                End If
            Next
            ConnectToWMI = ""     ' return empty string in case we don't find an SMS Provider
        End If
    End Function
    Private Sub GetBaseFolder()
        Try
            Dim sQuery As String
            Dim oWbemObjectSet As Object = Nothing
            Dim oWbemObject, oProp
            msSRSFolder = ""


            ' Reads the property list of the site's reporting point role. Every prop naming the
            ' folder (REPORT FOLDER or ROOTFOLDER) or the server URI overwrites its field, so the
            ' last match wins. msSRSFolder is reset first, but msReportServerURI keeps any earlier
            ' value when no prop names it.
            sQuery = "Select Props from SMS_SCI_SysResUse where sitecode='" & msSiteCode & "' and rolename='SMS SRS Reporting Point'"
            oWbemObjectSet = moWMIConnection.ExecQuery(sQuery, , _
                     wbemFlagReturnImmediately)
            For Each oWbemObject In oWbemObjectSet
                For Each oProp In oWbemObject.props
                    If UCase(oProp.propertyname) = "REPORT FOLDER" Or UCase(oProp.propertyname) = "ROOTFOLDER" Then

                        msSRSFolder = oProp.value2.tostring

                    End If
                    If UCase(oProp.propertyname) = "REPORTSERVERURI" Then
                        msReportServerURI = oProp.value2.tostring
                    End If
                Next
            Next
            AddLine("Base folder: " & msSRSFolder)
            AddLine("Report Server URI: " & msReportServerURI)
        Catch ex As Exception

            AddLine("Error handler triggered in GetBaseFolder: " & ex.Message, 3)

        End Try


    End Sub
    Sub GetDatabaseName()
        Dim sChunk As String = Nothing
        Try
            Dim sQuery
            Dim oWbemObjectSet As Object = Nothing
            Dim oWbemObject
            Dim sString As String
            Dim sChar As String
            Dim iLen, iLoop As Integer

            sQuery = "Select SiteSystem, SiteObject from SMS_SiteSystemSummarizer where role = 'SMS SQL Server' and objecttype = '1' and sitecode = '" & msSiteCode & "'"
            oWbemObjectSet = moWMIConnection.ExecQuery(sQuery, , _
                     wbemFlagReturnImmediately)
            ' SiteObject is scanned right to left, with sNextChunk as the state. End skips
            ' trailing backslashes, DB collects characters up to the next backslash and saves them
            ' as msDB, Middle starts the server chunk, and Bracket collects everything up to a ].
            For Each oWbemObject In oWbemObjectSet

                sString = oWbemObject.siteobject
                iLen = sString.Length


                Dim sNextChunk As String = "End"
                ' Trace for a value ending in ]\\SRV\CM_ABC: CM_ABC is collected and saved as
                ' msDB, \\SRV is then collected, and at the ] its leading backslashes are dropped,
                ' giving msServer SRV.
                For iLoop = iLen - 1 To 0 Step -1

                    sChar = sString.Substring(iLoop, 1)
                    ' In Bracket state backslashes are collected too, since the server chunk
                    ' starts with them.
                    If sChar <> "\" Or sNextChunk = "Bracket" Then
                        If sNextChunk = "End" Then
                            sNextChunk = "DB"
                            sChunk = sChar
                        ElseIf sNextChunk = "DB" Then
                            sChunk = sChar + sChunk
                        ElseIf sNextChunk = "Middle" Then
                            sNextChunk = "Bracket"
                            sChunk = sChar
                        ElseIf sNextChunk = "Bracket" Then
                            If sChar = "]" Then
                                Dim iLoop2, iMyPos As Integer
                                'This is the end
                                'Get out of loop
                                iMyPos = 0
                                ' Counts the leading backslashes so that Substring drops them,
                                ' e.g. \\SRV becomes SRV.
                                For iLoop2 = 0 To sChunk.Length - 1
                                    sChar = sChunk.Substring(iLoop2, 1)
                                    If sChar <> "\" Then
                                        'Nope
                                        Exit For
                                    End If
                                    iMyPos = iMyPos + 1
                                Next
                                msServer = sChunk.Substring(iMyPos)
                                CheckServerName()

                                AddLine("Report Server: " & msServer)
                                ' Leaves the character scan once the server is found; when several
                                ' rows come back, each later row overwrites msServer and msDB.
                                Exit For
                            End If

                            sChunk = sChar + sChunk
                        End If
                    ElseIf sNextChunk = "DB" Then
                        'This is the db
                        'save it
                        msDB = sChunk
                        AddLine("Report DB: " & msDB)
                        sChunk = ""
                        sNextChunk = "Middle"

                    End If
                Next


            Next
        Catch ex As Exception
            AddLine("Error handler triggered in GetDatabaseName", 3)

        End Try
    End Sub

    Private Sub DeleteMOF()


    End Sub


    Private Sub ReadXMLFile()
        Try
            ' Load and both readers share one Try, so a failure in ReadVersion skips ReadReports
            ' entirely. The lines after the Try are logged in every case.
            m_xmld.Load(msFileName)

            ReadVersion()
            ReadReports()

        Catch ex As Exception
            AddLine("Error in ReadNewXMLFileFormat: " & ex.Message, 3)
        End Try
        AddLine("Completed reading XML file")
        AddLine("Report Count: " & giReportCount.ToString)
    End Sub

    Private Sub ReadVersion()
        Dim sData As String

        ' Each Version node must have Major, Minor, Date and Editor children; if one is missing,
        ' the indexer returns Nothing and reading InnerText throws.
        m_nodelist = m_xmld.SelectNodes("/ESSetup/Info/Version")
        For Each m_node In m_nodelist

            sData = m_node("Major").InnerText
            sData = sData & "." & m_node("Minor").InnerText
            AddLine("XML File Version: " & sData)

            sData = m_node("Date").InnerText
            AddLine("XML File Last Date Edited: " & sData)

            sData = m_node("Editor").InnerText
            AddLine("XML File Last Editor: " & sData)


        Next
    End Sub

    Private Sub ReadReports()
        Dim sData As String
        Dim iRDLCount As Integer

        'Explicitly clear these so that empty parts of XML doc do not cause error
        giReportCount = 0
        gsListofReports = Nothing

        AddLine("Reading XML Reports")
        Dim bRDLMatch, bSQLMatch As Boolean
        Dim iNotApplic As Integer
        Dim bFirst As Boolean

        Try
            m_nodelist = m_xmld.SelectNodes("/ESSetup/Reports/Report")
            ' A report is kept when RDL_Version1 equals msSCCMVer, or when it is Both and the site
            ' is CM07 or CM12; Both never matches CM12R2 here.
            For Each m_node In m_nodelist
                sData = m_node("RDL_Version1").InnerText
                bRDLMatch = False
                If msSCCMVer = sData Then
                    bRDLMatch = True
                Else
                    If sData = "Both" Then
                        If msSCCMVer = "CM07" Or msSCCMVer = "CM12" Then
                            bRDLMatch = True
                        Else
                            bRDLMatch = False
                        End If
                    End If
                End If
                'Only get report info if this version used for this SCCM Version
                If bRDLMatch Then
                    giReportCount = giReportCount + 1
                    ' The arrays are 1-based: ReDim Preserve to the new count adds one slot and
                    ' leaves index 0 unused, and DeleteSPs and DeleteReports loop from 1 to match.
                    ReDim Preserve gsListofReports(giReportCount)

                    sData = m_node("Name").InnerText
                    gsListofReports(giReportCount).sName = sData

                    iRDLCount = m_node("NumRDL").InnerText
                    ' Takes the file name from the first RDL_VersionN that equals msSCCMVer or
                    ' Both; unlike the RDL_Version1 test above, Both is accepted here for any
                    ' version.
                    For iLoop As Integer = 1 To iRDLCount
                        sData = "RDL_Version" & iLoop.ToString
                        sData = m_node(sData).InnerText
                        If sData = msSCCMVer Or sData = "Both" Then
                            sData = "RDL_FileName" & iLoop.ToString
                            gsListofReports(giReportCount).sRDL = m_node(sData).InnerText
                            Exit For
                        End If
                    Next

                    sData = m_node("Hidden").InnerText
                    ' CBool throws on text that is neither a boolean word nor a number, which ends
                    ' the read at the catch. Link is stored only when it is numeric.
                    gsListofReports(giReportCount).bHidden = CBool(sData)

                    sData = m_node("Link").InnerText
                    If IsNumeric(sData) Then
                        gsListofReports(giReportCount).iLink = CInt(sData)
                    End If

                    sData = m_node("NumSQL").InnerText
                    iRDLCount = CInt(sData)
                    gsListofReports(giReportCount).iNumSQL = iRDLCount
                    bFirst = True
                    ' Matching SQL entries are appended to goSQL, so each report's entries sit
                    ' together starting at iSQLEntryPoint. Each entry that doesn't match lowers
                    ' iNumSQL by one, since iNotApplic is reset per entry. Example on CM12 with
                    ' NumSQL 3 and versions CM07, CM12, Both: two entries are appended and iNumSQL
                    ' ends at 2.
                    For iLoop As Integer = 1 To iRDLCount
                        sData = "SQLVersion" & iLoop.ToString
                        sData = m_node(sData).InnerText
                        If sData = msSCCMVer Then
                            bSQLMatch = True
                        Else
                            If sData = "Both" Then
                                If msSCCMVer = "CM07" Or msSCCMVer = "CM12" Then
                                    bSQLMatch = True
                                Else
                                    bSQLMatch = False
                                    'bug adjust it
                                    iNotApplic = iNotApplic + 1
                                End If
                            Else
                                bSQLMatch = False
                                'bug adjust it
                                iNotApplic = iNotApplic + 1
                            End If
                        End If
                        If bSQLMatch Then
                            giTotalSQL = giTotalSQL + 1
                            If bFirst Then
                                gsListofReports(giReportCount).iSQLEntryPoint = giTotalSQL
                                bFirst = False
                            End If
                            ' goSQL is also 1-based and grows by one slot for each matching entry.
                            ReDim Preserve goSQL(giTotalSQL)

                            sData = "SQLName" & iLoop.ToString
                            goSQL(giTotalSQL).sName = m_node(sData).InnerText

                            sData = "SQLDeclare" & iLoop.ToString
                            goSQL(giTotalSQL).sDeclare = m_node(sData).InnerText

                            sData = "SQL" & iLoop.ToString
                            goSQL(giTotalSQL).sSQL = m_node(sData).InnerText

                            sData = "SQLType" & iLoop.ToString
                            goSQL(giTotalSQL).sType = m_node(sData).InnerText

                        End If
                        If iNotApplic > 0 Then
                            gsListofReports(giReportCount).iNumSQL = gsListofReports(giReportCount).iNumSQL - iNotApplic
                        End If
                        iNotApplic = 0
                    Next
                End If
            Next

            AddLine("Report Count: " & giReportCount.ToString)
        Catch ex As Exception
            AddLine("Error in ReadReports: " & ex.Message, 3)
        End Try
    End Sub

    Private Sub GetXMLFileName()
        Try


            msFileName = System.Reflection.Assembly.GetExecutingAssembly().Location
            Dim iPos As Integer
            iPos = msFileName.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
            ' If the path has no directory separator, msFileName stays the executable's own path. Otherwise
            ' ESSetup.xml is expected beside the executable.
            If iPos > 0 Then
                msFileName = msFileName.Substring(0, iPos)
                msFileName = msFileName & "\ESSetup.xml"
            End If

        Catch ex As Exception
            AddLine("Error in GetXMLFileName: " & ex.Message, 3)
        End Try

    End Sub

    Private Sub DeleteSPs()

        Dim iReport As Integer

        Dim iSQLEntryPoint, iSQLCount As Integer
        Dim sSQLName As String
        Dim sSafeName As String

        ' GetDatabaseName sets msServer and msDB, which ExecuteSQLStmt needs to connect.
        GetDatabaseName()

        For iReport = 1 To giReportCount
            If gsListofReports(iReport).iNumSQL > 0 Then
                iSQLEntryPoint = gsListofReports(iReport).iSQLEntryPoint
                ' Walks the report's block in goSQL, e.g. entry point 4 with iNumSQL 2 covers
                ' goSQL(4) and goSQL(5).
                For iSQLCount = iSQLEntryPoint To iSQLEntryPoint + gsListofReports(iReport).iNumSQL - 1
                    sSQLName = goSQL(iSQLCount).sName
                    AddLine("Sql Name: " & sSQLName)
                    ' Single quotes are doubled inside the string literal and ] is doubled inside
                    ' the bracketed identifier, so names containing them still form valid
                    ' statements. IF EXISTS turns a missing procedure into a no-op.
                    sSafeName = sSQLName.Replace("'", "''")
                    ExecuteSQLStmt("IF EXISTS (SELECT name FROM sysobjects WHERE name = '" & sSafeName & "' AND type = 'P') Drop Procedure [" & sSQLName.Replace("]", "]]") & "]", sSQLName)
                Next

            End If
        Next
        ' Logged after the loop whatever the outcome; ExecuteSQLStmt logs each failed drop itself.
        AddLine("Successfully deleted SP's")
    End Sub

    Private Sub CheckServerName()
        Dim iPos As Integer
        ' Keeps the part before the first slash, so SRV/x becomes SRV; a name with no slash, or a
        ' slash at position 0, is left unchanged.
        iPos = msServer.IndexOf("/")
        If iPos > 0 Then
            msServer = msServer.Substring(0, iPos)
        End If

    End Sub

    Private Sub ExecuteSQLStmt(ByVal sql As String, ByVal sName As String)
        ' Uses Windows integrated authentication against the server and database found by
        ' GetDatabaseName; a new connection and command are built for every statement.
        msConnectionString = "Server=" & msServer & ";Database=" & msDB & "; Trusted_Connection=True;"

        moSQLConn = New SqlClient.SqlConnection(msConnectionString)
        If moSQLConn.State = ConnectionState.Open Then
            moSQLConn.Close()
        End If

        moSQLConn.ConnectionString = msConnectionString


        moSQLCmd = New SqlClient.SqlCommand(sql, moSQLConn)

        Try
            ' Only SqlException is caught and logged, so one failing connection or drop does not
            ' stop the remaining procedures.
            moSQLConn.Open()
            moSQLCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            AddLine("Error handler triggered in ExecuteSQLStmt: " & ex.Message & sName, 3)
            AddLine("Sql query: " & sql)
        End Try
        ' Runs after the catch, so the command is disposed and the connection closed after success
        ' or after a SqlException; other exception types propagate to the caller.
        moSQLCmd.Dispose()
        moSQLConn.Close()
    End Sub

    Private Sub DeleteReports()
        Try

            Dim sName As String
            Dim iReportCount As Integer
            ' GetBaseFolder supplies the base folder and server URI that SetSRSCredentials needs,
            ' so it must run first.
            GetBaseFolder()
            Dim sReportFolderName As String = "Ralrato Custom Reports"
            SetSRSCredentials()

            ' Now Remove the Reports     


            For iReportCount = 1 To giReportCount
                ' Each report path is /<base>/<fixed folder>/<name>, e.g. base ConfigMgr_ABC and
                ' report Foo give /ConfigMgr_ABC/<fixed folder>/Foo. A failing DeleteItem jumps to
                ' the catch, so the remaining reports and the folder are not deleted.
                sName = "/" & msSRSFolder & "/" & sReportFolderName & "/" & gsListofReports(iReportCount).sName
                AddLine("Deleting: " & sName)
                oRS2010.DeleteItem(sName)
            Next


            ' With the folder name fixed above, this test passes, so the folder itself is deleted
            ' after its reports.
            If sReportFolderName <> "Enhanced Web Reporting" Then
                sName = "/" & msSRSFolder & "/" & sReportFolderName
                oRS2010.DeleteItem(sName)
            End If
        Catch ex As Exception

            AddLine("Error in DeleteReports: " & ex.Message, 3)

        End Try
    End Sub

    Private Sub SetSRSCredentials()
        Dim bWorks As Boolean = False
        AddLine("Setting up SRS Credentials")

        ' For CM07 the URL is built from msServer, which GetDatabaseName set during DeleteSPs.
        If msSCCMVer = "CM07" Then
            'not in registry. Make "up"
            msReportServerURI = "https://" & msServer & "/reportserver"
        End If

        ' Set the Web Service URL
        msSRSConnect = msReportServerURI & "/ReportService2010.asmx"

        bWorks = True

        Try
            oRS2010.Url = msSRSConnect
            oRS2010.Credentials = CredentialCache.DefaultCredentials
            ' GetSystemPermissions serves as a probe: if the https endpoint can't be reached or
            ' rejects the process's Windows credentials, the catch clears bWorks.
            oRS2010.GetSystemPermissions()

        Catch ex As Exception
            AddLine("Error when connecting to SRS URL: " & msSRSConnect & " " & ex.Message, 3)
            bWorks = False
        End Try

        If Not bWorks Then
            Try
                ' Retries once over http by swapping the scheme; a second failure is only logged,
                ' and the proxy is left pointing at the http URL.
                msSRSConnect = msSRSConnect.Replace("https:", "http:")

                AddLine("Trying http: " & msSRSConnect)

                oRS2010.Url = msSRSConnect
                oRS2010.Credentials = CredentialCache.DefaultCredentials
                oRS2010.GetSystemPermissions()

            Catch ex As Exception
                AddLine("Error when connecting to SRS URL: " & msSRSConnect & " " & ex.Message, 3)
            End Try
        End If

    End Sub


End Module
