' Stand-in for the data-pull host's framework (namespace PluginInterface): only what the plug-in uses.
Namespace PluginInterface

    Public Class Dcs_DataPullSessionInfo

        ''' <summary>
        ''' One measurement: name and direction, actual, nominal, limits, the feature's X/Y/Z
        ''' nominals and the validation flags.
        ''' </summary>
        Public Class MEASTYPE
            Public MeasName As String
            Public MeasDir As String
            Public actl As Double
            Public nom As Double
            Public udl As Double
            Public ldl As Double
            Public xnom As Double
            Public ynom As Double
            Public znom As Double
            Public valid_featmatch As Integer
            Public valid_proximity As Integer
            Public valid_InSpec As Integer
        End Class

        ''' <summary>
        ''' The load's header record: IsNominal is 1 for a nominal file, 0 for an actual one.
        ''' </summary>
        Public Class HEADERTYPE
            Public IsNominal As Integer
            Public defSINGLEOUTFILE As Integer
        End Class

    End Class

    ''' <summary>
    ''' One sample of a load, as the plug-in fills it in.
    ''' </summary>
    Public Class Dcs_DataPullSession_ChildInfo
        Public FileFormatValidity As String
        Public LoadType As String
        Public ReportSentMessage As String
        Public S_SequenceNumber As String
        Public FeaturesRead As Integer
        Public FeaturesLoaded As Integer
        Public NumNominals As Integer
        Public NumFeatureMatch As Integer
        Public NumProximityMatch As Integer
        Public NumInSpecMatch As Integer
        Public Status As Integer
        Public PercentFeatureMatch As Double
        Public PercentInSpecMatch As Double
        Public PercentProximityMatch As Double
        Public TranslationStartDateTime As Date
        Public TranslationEndDateTime As Date
        Public LoadEndDateTime As Date
        Public S_DateTime As Date
        Public DPSessionParentID As Long
        Public S_LIST_AUX_HEADERS As New ArrayList
        Public S_LIST_AUX_VALUES As New ArrayList

        Private _ConnString As String

        ''' <summary>
        ''' Keeps the connection string of the database the sample is loaded into.
        ''' </summary>
        Public Sub InitChild(ByVal connString As String)
            _ConnString = connString
        End Sub
    End Class

End Namespace
