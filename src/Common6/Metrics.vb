Imports Microsoft.ApplicationInsights
Imports Microsoft.ApplicationInsights.Extensibility

Namespace Common6

    Public Class InitMetricsParams
        Public Property ConnectionString As String
        Public Property IsDeveloperMode As Boolean

        ''' <summary>No error-reporting client is served (see Metrics): its key goes unused.</summary>
        Public Sub New(connectionString As String, errorReportingApiKey As String, isDeveloperMode As Boolean)
            Me.ConnectionString = connectionString
            Me.IsDeveloperMode = isDeveloperMode
        End Sub
    End Class

    ''' <summary>
    ''' Usage telemetry through Application Insights. One client serves the whole process; the user
    ''' id given to SetRaygunUserId (there is no separate error-reporting client) goes with every
    ''' item sent.
    ''' </summary>
    Public Class Metrics

        Private Shared _Client As TelemetryClient

        Public Shared Sub InitializeApplication(params As InitMetricsParams, applicationName As String)
            Dim configuration As TelemetryConfiguration = TelemetryConfiguration.CreateDefault()
            configuration.ConnectionString = params.ConnectionString
            configuration.TelemetryChannel.DeveloperMode = params.IsDeveloperMode
            ' The ingestion service refuses items whose instrumentation key isn't a GUID (such as the
            ' placeholder a build without a key carries), so nothing is sent for them.
            configuration.DisableTelemetry = Not Guid.TryParse(configuration.InstrumentationKey, Nothing)
            _Client = New TelemetryClient(configuration)
            _Client.Context.Cloud.RoleName = applicationName
            _Client.Context.Component.Version = GetApplicationInformationalVersion(True)
        End Sub

        Public Shared Sub SetRaygunUserId(userId As String)
            If _Client IsNot Nothing Then _Client.Context.User.Id = userId
        End Sub

        Public Shared Sub TrackEvent(eventName As String, Optional properties As Dictionary(Of String, String) = Nothing, Optional metrics As Dictionary(Of String, Double) = Nothing)
            _Client?.TrackEvent(eventName, properties, metrics)
        End Sub

        Public Shared Sub TrackMetric(metricName As String, value As Double, Optional properties As Dictionary(Of String, String) = Nothing)
            _Client?.TrackMetric(metricName, value, properties)
        End Sub

        Public Shared Sub Flush(Optional waitForSend As Boolean = False)
            _Client?.Flush()
        End Sub

        ''' <summary>
        ''' Turns name, value, name, value... into a property dictionary.
        ''' </summary>
        Public Shared Function GetPropertiesFromPairsArray(ParamArray pairs As String()) As Dictionary(Of String, String)
            Dim properties As New Dictionary(Of String, String)
            For i As Integer = 0 To pairs.Length - 2 Step 2
                properties(pairs(i)) = pairs(i + 1)
            Next
            Return properties
        End Function

    End Class

    ''' <summary>
    ''' Tracks events on behalf of an object, naming its type with each event.
    ''' </summary>
    Public Class ObjectWatcher
        Public ReadOnly Property Watched As Object

        ''' <summary>The callers track neither the object's creation nor its disposal.</summary>
        Public Sub New(watched As Object, Optional trackCreation As Boolean = False, Optional trackDisposal As Boolean = False)
            Me.Watched = watched
        End Sub

        Public Sub TrackEvent(eventName As String, Optional properties As Dictionary(Of String, String) = Nothing)
            Dim all As New Dictionary(Of String, String)(If(properties, New Dictionary(Of String, String)))
            all("type") = Watched?.GetType.Name
            Metrics.TrackEvent(eventName, all)
        End Sub
    End Class

End Namespace
