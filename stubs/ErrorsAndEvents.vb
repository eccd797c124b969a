' Stand-in for the data-pull host's SDK: the ErrorsAndEvents types that the plug-in uses, and no more.

Namespace ErrorsAndEvents

    Public Class Dcs_DataPullSessionInfo

        ''' <summary>
        ''' One measure of a sample, or one entry of the host's master list.
        ''' </summary>
        Public Class MEASTYPE
            Public MeasName As String
            Public MeasDir As String
            Public nom, udl, ldl, actl, xnom, ynom, znom As Double
            Public valid_featmatch, valid_proximity, valid_InSpec As Integer
        End Class

    End Class

    ''' <summary>
    ''' One sample of a translated file, as the host reports it.
    ''' </summary>
    Public Class Dcs_DataPullSession_ChildInfo
        Public TranslationStartDateTime, TranslationEndDateTime, LoadEndDateTime As Date
        Public FileFormatValidity, LoadType, ReportSentMessage, S_DateTime, S_SequenceNumber As String
        Public DPSessionParentID As Integer
        Public NumNominals, NumFeatureMatch, NumProximityMatch, NumInSpecMatch, FeaturesRead, FeaturesLoaded, Status As Integer
        Public PercentFeatureMatch, PercentProximityMatch, PercentInSpecMatch As Double

        ''' <summary>
        ''' The host keeps its session bookkeeping here; the stand-in keeps none.
        ''' </summary>
        Public Sub InitChild(connString As String)
        End Sub
    End Class

End Namespace
