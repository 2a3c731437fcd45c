' Stand-in for the host program's framework: the sample (child session) and measurement records.
Namespace ErrorsAndEvents
    Public Class Dcs_DataPullSession_ChildInfo
        Public TranslationStartDateTime, TranslationEndDateTime, LoadEndDateTime, S_DateTime As Date
        Public FileFormatValidity, S_SequenceNumber, LoadType, ReportSentMessage As String
        Public DPSessionParentID, Status, FeaturesRead, FeaturesLoaded, NumNominals As Integer
        Public NumFeatureMatch, NumProximityMatch, NumInSpecMatch As Integer
        Public PercentFeatureMatch, PercentInSpecMatch, PercentProximityMatch As Double

        ''' <summary>Opens the child session: a new sample with no status yet. The stand-in keeps no session table in the database.</summary>
        Public Sub InitChild(ByVal strConnString As String)
            Status = 0
            ReportSentMessage = ""
        End Sub
    End Class

    Public Class Dcs_DataPullSessionInfo
        Public Class MEASTYPE
            Public MeasName, MeasDir, area, description As String
            Public nom, ldl, udl, actl, xnom, ynom, znom As Double
            Public valid_featmatch, valid_proximity, valid_InSpec As Integer
        End Class
    End Class
End Namespace
