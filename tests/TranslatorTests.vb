''' <summary>
''' Runs the translator end to end on small CSV reports in a per-test temp folder, then checks the
''' returned samples, the SQLite row count and the CSV export written beside the report (its path
''' plus ".NOM" or ".ACTL"). Report writes the input, Load sets up the plug-in as the host does, and
''' Exported and StoredRows read back the results. All Load calls in one test share one database, so
''' a nominal load followed by an actual load tests validation, and a repeated load hits the
''' duplicate check.
''' </summary>
Public Class TranslatorTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own new folder, so its database and log start empty.
    ''' </summary>
    Private ReadOnly dir As String = Directory.CreateTempSubdirectory().FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>Writes a report into the temp folder, ISO-8859-1 as the translator reads it.</summary>
    Private Function Report(ByVal name As String, ByVal text As String) As String
        Dim file As String = Path.Combine(dir, name)
        ' In Latin-1 the ± sign is one byte, so the tolerance cells reach the translator as
        ' written.
        IO.File.WriteAllText(file, text, Encoding.Latin1)
        Return file
    End Function

    ''' <summary>Sets up the plug-in as the host does and translates the report.</summary>
    Private Function Load(ByVal file As String, ByVal isNominal As Integer, Optional ByVal ruleId As Integer = 0) As Dcs_DataPullSession_ChildInfo()
        Dim plugin As New dgTranslator_Plugin With {.FileName = file, .OriginalFileName = file, .LogFile = Path.Combine(dir, "dcs.log"), .ConnString = "Data Source=" & Path.Combine(dir, "dcs.db"), ._ValidationRule_ID = ruleId}
        plugin.defHeader.IsNominal = isNominal
        If isNominal = 0 Then plugin.LoadStoredNominals()
        Dim samples() As Dcs_DataPullSession_ChildInfo = {New Dcs_DataPullSession_ChildInfo}
        plugin.Translate(samples)
        Return samples
    End Function

    ''' <summary>The rows of a CSV export, without the header line and the sample time column.</summary>
    Private Function Exported(ByVal file As String) As String()
        ' Column 1 is the generated sample time, so it is dropped: "S1,t,P1,X" compares as
        ' "S1,P1,X". The split is on bare commas, so compared values must not contain commas.
        Return IO.File.ReadAllLines(file).Skip(1).Select(Function(l) String.Join(",", l.Split(","c).Where(Function(v, i) i <> 1))).ToArray()
    End Function

    Private Function StoredRows() As Long
        Using conn As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & Path.Combine(dir, "dcs.db")), cmd = conn.CreateCommand()
            conn.Open()
            cmd.CommandText = "SELECT COUNT(*) FROM Measurements"
            Return CLng(cmd.ExecuteScalar())
        End Using
    End Function

    <Fact>
    Public Sub NominalLoadGivesOneSamplePerColumnWithAbsoluteLimitsAndFeatureNominals()
        ' Tolerance forms: "0.5/-0.25" on 100 gives 99.75 to 100.5, "±0.5" on 200 gives 199.5 to
        ' 200.5, an empty tolerance on 300 gives 299 to 301, and a bare 0.5 on 5 gives 5 to 5.5.
        ' The repeated header and the short P2 row are not read, leaving four features.
        Dim file = Report("nom.csv", "Feature Name,Control,Nominal,Tolerance,S1,S2,S3" & vbLf &
                                      "P1,Point X,100,0.5/-0.25,100.1,,abc" & vbLf &
                                      "P1,Point Y,200,±0.5,200.1,200.2,200.3" & vbLf &
                                      "Feature Name,Control,Nominal,Tolerance,S1,S2,S3" & vbLf &
                                      "P1,Point Z,300,,300.1,300.2,300.3" & vbLf &
                                      "P1,3D Distance,5,0.5,5.1,5.2,5.3" & vbLf &
                                      "P2,DEV,1" & vbLf)
        Dim samples = Load(file, 1)

        Assert.Equal({"S1", "S2", "S3"}, samples.Select(Function(s) s.S_SequenceNumber))
        For Each s In samples
            Assert.Equal(("Nominal", 1, 4, 4), (s.LoadType, s.Status, s.FeaturesRead, s.FeaturesLoaded))
        Next
        ' S3's time is S1's plus two seconds.
        Assert.Equal(samples(0).S_DateTime.AddSeconds(2), samples(2).S_DateTime)
        ' Three samples of four features give 12 rows.
        Assert.Equal(12, StoredRows())
        Dim exportedRows = Exported(file & ".NOM")
        ' Point X, Y and Z put 100, 200 and 300 into xnom, ynom and znom on every row, 3D Distance
        ' becomes direction V, and S2's blank X cell is exported as 99999999.
        Assert.Equal({"S1,P1,X,100,99.75,100.5,100.1,100,200,300",
                      "S1,P1,Y,200,199.5,200.5,200.1,100,200,300",
                      "S1,P1,Z,300,299,301,300.1,100,200,300",
                      "S1,P1,V,5,5,5.5,5.1,100,200,300",
                      "S2,P1,X,100,99.75,100.5,99999999,100,200,300"}, exportedRows.Take(5))
        ' Rows come four per sample, so index 8 is S3's first row, whose "abc" also becomes
        ' 99999999.
        Assert.Equal("S3,P1,X,100,99.75,100.5,99999999,100,200,300", exportedRows(8))
    End Sub

    <Fact>
    Public Sub ActualLoadIsCheckedAgainstStoredNominals()
        Const head As String = "Feature Name,Control,Nominal,Tolerance,"
        Load(Report("nom.csv", head & "N1" & vbLf & "H1,DEV,10,0.5/-0.5,10" & vbLf & "H2,DEV,20,0.5/-0.5,20" & vbLf & "H3,DEV,30,0.5/-0.5,30" & vbLf & "H4,DEV,40,0.5/-0.5,40" & vbLf & "H5,DEV,50,0.5/-0.5,50" & vbLf), 1)
        ' Against nominals 10 to 50 with ±0.5, A1's H5 of 99 is off, so 4 of 5 features (80%) are
        ' near and in spec; A2's 60, 70 and 80 fail proximity under rule 2; A3 matches exactly.
        Dim file = Report("act.csv", head & "A1,A2,A3" & vbLf & "H1,DEV,10,0.5/-0.5,10.1,10,10" & vbLf & "H2,DEV,20,0.5/-0.5,20.1,20,20" & vbLf & "H3,DEV,30,0.5/-0.5,30.1,60,30" & vbLf & "H4,DEV,40,0.5/-0.5,40.1,70,40" & vbLf & "H5,DEV,50,0.5/-0.5,99,80,50" & vbLf)
        Dim samples = Load(file, 0, 2)

        Assert.Equal(("Actual", 1, 5), (samples(0).LoadType, samples(0).Status, samples(0).FeaturesLoaded))
        Assert.Equal((100.0, 80.0, 80.0), (samples(0).PercentFeatureMatch, samples(0).PercentProximityMatch, samples(0).PercentInSpecMatch))
        Assert.Equal(-3, samples(1).Status)
        Assert.Contains("Failed Proximity Validation", samples(1).ReportSentMessage)
        Assert.Equal((1, 5), (samples(2).Status, samples(2).FeaturesLoaded))
        ' Only A1 and A3 are exported, five rows each.
        Assert.Equal(10, Exported(file & ".ACTL").Length)
        Assert.All(Exported(file & ".ACTL"), Sub(l) Assert.DoesNotContain("A2,", l))

        ' H1 matches a stored name but K2 to K5 do not, so the name check fails and nothing of
        ' this report is stored, keeping 5 nominal plus 10 actual rows.
        Dim renamed = Load(Report("other.csv", head & "B1" & vbLf & "H1,DEV,10,0.5/-0.5,10" & vbLf & "K2,DEV,20,0.5/-0.5,20" & vbLf & "K3,DEV,30,0.5/-0.5,30" & vbLf & "K4,DEV,40,0.5/-0.5,40" & vbLf & "K5,DEV,50,0.5/-0.5,50" & vbLf), 0, 2)(0)
        Assert.Equal(-2, renamed.Status)
        Assert.Contains("Failed MeasName Validation", renamed.ReportSentMessage)
        Assert.Equal(15, StoredRows())
    End Sub

    <Fact>
    Public Sub SameReportLoadedTwiceIsADuplicate()
        Dim file = Report("act.csv", "Feature Name,Control,Nominal,Tolerance,A1,A2" & vbLf & "H1,DEV,10,0.5,10.1,10.2" & vbLf)
        Assert.All(Load(file, 0), Sub(s) Assert.Equal(1, s.Status))
        ' The first load stores one row per sample; loading the same file again stores nothing,
        ' leaving 2 rows.
        For Each s In Load(file, 0)
            Assert.Equal(0, s.Status)
            Assert.Contains("Data not inserted to database. Possible duplicate file.", s.ReportSentMessage)
        Next
        Assert.Equal(2, StoredRows())
    End Sub

    <Fact>
    Public Sub EachKnownHeaderLayoutIsRead()
        ' Each report pairs with its expected export. USL and LSL give limits 9 and 12 directly,
        ' +TOL and -TOL on 5 give 4.75 to 5.5, the SR NO layout takes upper-cased sample names
        ' from its second header line and skips STATUS, and the Nom/Meas layout yields one sample
        ' named after the file.
        Dim layouts As New Dictionary(Of String, String()) From {
            {"Units,Object,Control,Nominal,Tolerance,U1" & vbLf & "mm,F1,Circle X,1,0.5,1.25", {"U1,F1,X,1,1,1.5,1.25,1,0,0"}},
            {"Object,Control,Nominal,USL,LSL,O1,O2" & vbLf & "F2,?,10,12,9,11,8" & vbLf & "F3,?,20,21,19,20.5", {"O1,F2,V,10,9,12,11,0,0,0", "O2,F2,V,10,9,12,8,0,0,0"}},
            {"Units,Object,Control, NOMINAL ,   +TOL  ,   -TOL  ,T1" & vbLf & "mm,F3,Point Y,5,0.5,-0.25,5.5", {"T1,F3,Y,5,4.75,5.5,5.5,0,5,0"}},
            {"Description,Axis, NOMINAL ,   +TOL  ,   -TOL  ,D1" & vbLf & "F4,,7,0.5,-0.5,7.5", {"D1,F4,V,7,6.5,7.5,7.5,0,0,0"}},
            {"SR NO,Dimension / Characteristics,Control,Specification,Toll,," & vbLf & ",,,,,p1,p2,STATUS" & vbLf & "1,F5,DEV,20,±0.5,20.25,19.5,OK", {"P1,F5,DEV,20,19.5,20.5,20.25,0,0,0", "P2,F5,DEV,20,19.5,20.5,19.5,0,0,0"}},
            {"Name,Control,Nom,Meas,Tol,Dev" & vbLf & "F6,Circle Z,3,3.25,0.5,0.25", {"layout5,F6,Z,3,3,3.5,3.25,0,0,3"}}}
        For Each layout In layouts
            ' The name carries the layout's index, so the last layout's sample is called layout5.
            Dim file = Report("layout" & layouts.Keys.ToList().IndexOf(layout.Key) & ".csv", layout.Key & vbLf)
            Assert.All(Load(file, 1), Sub(s) Assert.Equal(1, s.Status))
            Assert.Equal(layout.Value, Exported(file & ".NOM"))
        Next
    End Sub

    <Fact>
    Public Sub ReportWithNoKnownHeaderMarksTheFirstSample()
        ' Text with no known header and a header with an unknown Size column each give their own
        ' message.
        For Each bad In {("hello,world" & vbLf & "1,2", "Column header line not found"), ("Object,Control,Nominal,Size,S1" & vbLf & "F1,DEV,1,2,3", "Invalid or unknown file format")}
            Dim file = Report("bad.csv", bad.Item1 & vbLf)
            Dim samples = Load(file, 1)
            Assert.Equal(-9, samples(0).Status)
            Assert.StartsWith("File could not be read:" & file, samples(0).ReportSentMessage)
            Assert.Contains(bad.Item2, samples(0).ReportSentMessage)
        Next
    End Sub

    <Fact>
    Public Sub SplitTrimAndSplitTbl()
        Dim plugin As New dgTranslator_Plugin
        ' The field "a" comes back as "a, and """y""" as "y".
        Assert.Equal({"""a", """y""", "z"}, plugin.SplitTrim("""a"",""""y"""""",z"))
        ' Runs of spaces and commas act as one break and leading blanks give no empty field, so
        ' twelve fields result.
        Assert.Equal({"a", "b", "c", "4", "5", "6", "7", "8", "9", "10", "11", "12"}, plugin.SplitTbl("  a,,b c 4 5 6 7 8 9 10 11 12", " ,"))
        ' An empty line still yields one empty field.
        Assert.Equal({""}, plugin.SplitTbl(""))
    End Sub
End Class
