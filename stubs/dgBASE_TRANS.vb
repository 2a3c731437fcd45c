' Stand-in for the host program's framework: the base class of translator plug-ins. The host sets
' its fields and calls Translate; its exports store samples in a SQLite database named by
' ConnString (such as "Data Source=dcs.db") and write them to CSV files.
Namespace dgBASE_TRANS
    Public MustInherit Class dgBASE_TRANS_Plugin
        Public FileName, OriginalFileName, LogFile, ConnString As String
        Public _Sessionid, _ValidationRule_ID As Integer
        Public defHeader As New PluginCommon.HeadRecType
        ' One empty slot while no nominals are stored.
        Public _ValidMeasArray(0) As Dcs_DataPullSessionInfo.MEASTYPE

        Public ReadOnly Property _strOrigFileName As String
            Get
                Return OriginalFileName
            End Get
        End Property

        Public ReadOnly Property _HeaderRec As PluginCommon.HeadRecType
            Get
                Return defHeader
            End Get
        End Property

        Public MustOverride Function Translate(ByRef SampleArray() As Dcs_DataPullSession_ChildInfo) As Integer

        Private Shared Function OpenDb(ByVal strConnString As String) As SqliteConnection
            Dim conn As New SqliteConnection(strConnString)
            conn.Open()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS Measurements (SampleId TEXT, SampleTime TEXT, LoadType TEXT, FileName TEXT, MeasName TEXT, MeasDir TEXT, nom REAL, ldl REAL, udl REAL, actl REAL, xnom REAL, ynom REAL, znom REAL, valid_featmatch INTEGER, valid_proximity INTEGER, valid_InSpec INTEGER)"
                cmd.ExecuteNonQuery()
            End Using
            Return conn
        End Function

        ''' <summary>
        ''' Stores one row per measurement of the sample and returns the rows stored, or 0 when a
        ''' sample with that id and time is stored already.
        ''' </summary>
        Public Function ExportData(ByRef SampleInfoArray() As Dcs_DataPullSession_ChildInfo, ByRef SampleMeasArray() As Dcs_DataPullSessionInfo.MEASTYPE, ByVal strSampleId As String, ByVal strSampleTime As String, ByVal header As PluginCommon.HeadRecType, ByVal strLogFile As String, ByVal strOrigFileName As String, ByVal strConnString As String, ByVal bSingleOutFile As Boolean) As Integer
            Using conn = OpenDb(strConnString), tran = conn.BeginTransaction(), cmd = conn.CreateCommand()
                cmd.Transaction = tran
                cmd.CommandText = "SELECT COUNT(*) FROM Measurements WHERE SampleId = $p0 AND SampleTime = $p1"
                cmd.Parameters.AddWithValue("$p0", strSampleId)
                cmd.Parameters.AddWithValue("$p1", strSampleTime)
                If CLng(cmd.ExecuteScalar()) > 0 Then Return 0
                cmd.CommandText = "INSERT INTO Measurements VALUES ($p0, $p1, $p2, $p3, $p4, $p5, $p6, $p7, $p8, $p9, $p10, $p11, $p12, $p13, $p14, $p15)"
                For Each m In SampleMeasArray
                    cmd.Parameters.Clear()
                    For Each value In New Object() {strSampleId, strSampleTime, SampleInfoArray(0).LoadType, strOrigFileName, m.MeasName, m.MeasDir, m.nom, m.ldl, m.udl, m.actl, m.xnom, m.ynom, m.znom, m.valid_featmatch, m.valid_proximity, m.valid_InSpec}
                        cmd.Parameters.AddWithValue("$p" & cmd.Parameters.Count, value)
                    Next
                    cmd.ExecuteNonQuery()
                Next
                tran.Commit()
                Return SampleMeasArray.Length
            End Using
        End Function

        ''' <summary>Appends the sample's measurements as CSV rows to strOutFile, under a header line when the file is new.</summary>
        Public Sub ExportData_DB2CSV(ByRef SampleArray() As Dcs_DataPullSession_ChildInfo, ByRef SampleMeasArray() As Dcs_DataPullSessionInfo.MEASTYPE, ByVal strSampleId As String, ByVal strSampleTime As String, ByVal header As PluginCommon.HeadRecType, ByVal strLogFile As String, ByVal strOrigFileName As String, ByVal strOutFile As String)
            Dim lines As New List(Of String)
            If Not File.Exists(strOutFile) Then lines.Add("SampleId,SampleTime,MeasName,MeasDir,nom,ldl,udl,actl,xnom,ynom,znom")
            For Each m In SampleMeasArray
                lines.Add(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10}", strSampleId, strSampleTime, m.MeasName, m.MeasDir, m.nom, m.ldl, m.udl, m.actl, m.xnom, m.ynom, m.znom))
            Next
            File.AppendAllLines(strOutFile, lines)
        End Sub

        ''' <summary>Fills _ValidMeasArray with the stored nominals: the rows of load type "Nominal" in the database named by ConnString.</summary>
        Public Sub LoadStoredNominals()
            Dim noms As New List(Of Dcs_DataPullSessionInfo.MEASTYPE)
            Using conn = OpenDb(ConnString), cmd = conn.CreateCommand()
                cmd.CommandText = "SELECT MeasName, MeasDir, nom, ldl, udl, xnom, ynom, znom FROM Measurements WHERE LoadType = $p0"
                cmd.Parameters.AddWithValue("$p0", "Nominal")
                Using r = cmd.ExecuteReader()
                    Do While r.Read()
                        noms.Add(New Dcs_DataPullSessionInfo.MEASTYPE With {.MeasName = r.GetString(0), .MeasDir = r.GetString(1), .nom = r.GetDouble(2), .ldl = r.GetDouble(3), .udl = r.GetDouble(4), .xnom = r.GetDouble(5), .ynom = r.GetDouble(6), .znom = r.GetDouble(7)})
                    Loop
                End Using
            End Using
            If noms.Count > 0 Then _ValidMeasArray = noms.ToArray()
        End Sub
    End Class
End Namespace
