' The run's log: a file beside the program with the program's name and the extension .log, one
' line a step with its time and severity (1 information, 3 error).
Module LogFile

    Private msLogFile As String

    Sub GetLogFilePath()
        msLogFile = Path.ChangeExtension(System.Reflection.Assembly.GetExecutingAssembly().Location, "log")
    End Sub

    Sub AddIntroToLogFile()
        Dim oName = System.Reflection.Assembly.GetExecutingAssembly().GetName()
        File.AppendAllText(msLogFile, "==== " & oName.Name & " " & oName.Version.ToString & " started " & Now.ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf)
    End Sub

    Sub AddLine(ByVal sText As String, Optional ByVal iSeverity As Integer = 1)
        File.AppendAllText(msLogFile, Now.ToString("HH:mm:ss") & vbTab & iSeverity & vbTab & sText & vbCrLf)
    End Sub

End Module
