' Plays the host program's part: loads one report through the translator.
' dotnet run --project example -- <report.csv> nominal|actual [validation rule id]
Module Program
    Function Main(ByVal args() As String) As Integer
        ' With fewer than two arguments it exits with code 2 before making the plug-in.
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: <report.csv> nominal|actual [validation rule id]")
            Return 2
        End If
        Dim plugin As New dgTranslator_Plugin
        plugin.FileName = Path.GetFullPath(args(0))
        plugin.OriginalFileName = plugin.FileName
        plugin.LogFile = Path.GetFullPath("dcs.log")
        plugin.ConnString = "Data Source=dcs.db"
        ' Only the exact text "nominal" makes a nominal load; anything else, "Nominal" included,
        ' is an actual load.
        plugin.defHeader.IsNominal = If(args(1) = "nominal", 1, 0)
        If args.Length > 2 Then plugin._ValidationRule_ID = CInt(args(2))
        ' Actual loads are checked against stored nominals, so they must be in _ValidMeasArray
        ' before Translate runs.
        If plugin.defHeader.IsNominal = 0 Then plugin.LoadStoredNominals()

        Dim samples() As Dcs_DataPullSession_ChildInfo = {New Dcs_DataPullSession_ChildInfo}
        Dim rc As Integer = plugin.Translate(samples)
        For Each s In samples
            Console.WriteLine("{0} {1:yyyy-MM-dd HH:mm:ss} {2} status {3} read {4} loaded {5} match {6}% proximity {7}% in spec {8}%{9}", s.S_SequenceNumber, s.S_DateTime, s.LoadType, s.Status, s.FeaturesRead, s.FeaturesLoaded, s.PercentFeatureMatch, s.PercentProximityMatch, s.PercentInSpecMatch, s.ReportSentMessage)
        Next
        Console.WriteLine("Translate returned " & rc)
        ' Returns 0 whatever Translate returned; rc is only printed.
        Return 0
    End Function
End Module
