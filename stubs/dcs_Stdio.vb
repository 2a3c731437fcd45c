' Stand-in for the host program's framework: its status log.
Public Module dcs_Stdio
    ''' <summary>Appends a time-stamped line with the level to the log file.</summary>
    Public Sub AddStatusLog(ByVal strMessage As String, ByVal strLogFile As String, ByVal iLevel As Integer)
        File.AppendAllText(strLogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & iLevel & vbTab & strMessage & Environment.NewLine)
    End Sub
End Module
