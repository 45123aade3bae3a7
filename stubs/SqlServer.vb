' Stand-in for SQL Server, which can't be had here: a TDS server on 127.0.0.1:1433 holding the site
' database's stored procedures (the Database element of the site description). It answers PRELOGIN
' without encryption, takes LOGIN7 to that database whatever its token, and runs each batch: the
' program's "IF EXISTS (SELECT name FROM sysobjects WHERE name = 'X' AND type = 'P') Drop Procedure
' [X]" drops X if it is there; any other statement answers an error.
Module SqlServer

    Private ReadOnly moDropIfExists As New Regex("^IF EXISTS \(SELECT name FROM sysobjects WHERE name = '((?:[^']|'')*)' AND type = 'P'\) Drop Procedure \[((?:[^\]]|\]\])*)\]$", RegexOptions.IgnoreCase)

    Sub Start(ByVal oSite As XElement)
        Dim oListener As New TcpListener(IPAddress.Loopback, 1433)
        oListener.Start()
        Call New Thread(Sub()
                            Do
                                Dim oClient = oListener.AcceptTcpClient()
                                Call New Thread(Sub() Serve(oClient.GetStream(), oSite)).Start()
                            Loop
                        End Sub).Start()
    End Sub

    Private Sub Serve(ByVal oStream As NetworkStream, ByVal oSite As XElement)
        Dim oDatabase = oSite.Element("Database")
        Do
            Dim iType As Byte
            Dim abData = ReadMessage(oStream, iType)
            If abData Is Nothing Then Exit Do
            Select Case iType
                Case &H12 ' PRELOGIN: VERSION 15.0, ENCRYPTION not supported
                    Send(oStream, {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                Case &H10 ' LOGIN7
                    Dim sDatabase = Encoding.Unicode.GetString(abData, BitConverter.ToUInt16(abData, 68), 2 * BitConverter.ToUInt16(abData, 70))
                    If Not Same(sDatabase, oDatabase.@Name) Then
                        Send(oStream, Failure(4060, "Cannot open database """ & sDatabase & """ requested by the login. The login failed."))
                    Else
                        Send(oStream, Token(&HE3, {1}, BVarChar(oDatabase.@Name), BVarChar("master")),
                             Token(&HAD, {1, &H74, 0, 0, 4}, BVarChar("Stand-in SQL Server"), {15, 0, 0, 0}), Done(0))
                    End If
                Case 1 ' SQL_BATCH: ALL_HEADERS, then the text
                    Dim iHeaders = BitConverter.ToInt32(abData, 0)
                    Send(oStream, Execute(Encoding.Unicode.GetString(abData, iHeaders, abData.Length - iHeaders), oDatabase))
            End Select
        Loop
    End Sub

    Private Function Execute(ByVal sSql As String, ByVal oDatabase As XElement) As Byte()
        Dim oDrop = moDropIfExists.Match(sSql.Trim())
        If Not oDrop.Success Then Return Failure(102, "The SQL Server stand-in runs only the drop of a procedure: " & sSql)
        Dim sExists = oDrop.Groups(1).Value.Replace("''", "'"), sName = oDrop.Groups(2).Value.Replace("]]", "]")
        SyncLock oDatabase.Parent
            Dim oProcedures = oDatabase.Elements("Procedure")
            If oProcedures.Any(Function(p) Same(p.@Name, sExists)) Then
                Dim oProcedure = oProcedures.FirstOrDefault(Function(p) Same(p.@Name, sName))
                If oProcedure Is Nothing Then Return Failure(3701, "Cannot drop the procedure '" & sName & "', because it does not exist or you do not have permission.")
                oProcedure.Remove()
                Site.Save(oDatabase.Parent)
            End If
        End SyncLock
        Return Done(0)
    End Function

    ' A TDS message: packets of an 8-byte header (type, status with 1 on the last, big-endian length).
    Private Function ReadMessage(ByVal oStream As NetworkStream, ByRef iType As Byte) As Byte()
        Dim oMessage As New MemoryStream
        Dim abHeader(7) As Byte
        Do
            If Not ReadAll(oStream, abHeader) Then Return Nothing
            Dim abData(abHeader(2) * 256 + abHeader(3) - 9) As Byte
            If Not ReadAll(oStream, abData) Then Return Nothing
            iType = abHeader(0)
            oMessage.Write(abData, 0, abData.Length)
        Loop Until (abHeader(1) And 1) = 1
        Return oMessage.ToArray()
    End Function

    Private Function ReadAll(ByVal oStream As NetworkStream, ByVal abBuffer As Byte()) As Boolean
        Dim iRead = 0
        While iRead < abBuffer.Length
            Dim iCount = oStream.Read(abBuffer, iRead, abBuffer.Length - iRead)
            If iCount = 0 Then Return False
            iRead += iCount
        End While
        Return True
    End Function

    Private Sub Send(ByVal oStream As NetworkStream, ParamArray aabParts As Byte()())
        Dim abData = aabParts.SelectMany(Function(a) a).ToArray()
        Dim iLength = abData.Length + 8
        oStream.Write({4, 1, CByte(iLength \ 256), CByte(iLength Mod 256), 0, 0, 1, 0}, 0, 8)
        oStream.Write(abData, 0, abData.Length)
    End Sub

    Private Function Token(ByVal iType As Byte, ParamArray aabParts As Byte()()) As Byte()
        Dim abBody = aabParts.SelectMany(Function(a) a).ToArray()
        Return {iType}.Concat(BitConverter.GetBytes(CUShort(abBody.Length))).Concat(abBody).ToArray()
    End Function

    Private Function BVarChar(ByVal sText As String) As Byte()
        Return {CByte(sText.Length)}.Concat(Encoding.Unicode.GetBytes(sText)).ToArray()
    End Function

    Private Function Done(ByVal iStatus As UShort) As Byte()
        Return New Byte() {&HFD}.Concat(BitConverter.GetBytes(iStatus)).Concat(New Byte(9) {}).ToArray()
    End Function

    ' ERROR (number, state 1, class 16, message, server, procedure, line), then DONE with its error bit.
    Private Function Failure(ByVal iNumber As Integer, ByVal sMessage As String) As Byte()
        Return Token(&HAA, BitConverter.GetBytes(iNumber), {1, 16}, BitConverter.GetBytes(CUShort(sMessage.Length)),
                     Encoding.Unicode.GetBytes(sMessage), BVarChar("localhost"), BVarChar(""), BitConverter.GetBytes(1)).Concat(Done(2)).ToArray()
    End Function

End Module
