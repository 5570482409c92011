Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' A station's settings: one row of the playout database's Settings table (StationId = the
    ''' station, Name = "StationSettings") holding them as JSON, so what the row lacks keeps the
    ''' default given here. Partial: its other groups (adverts, AI voice, hour template,
    ''' housekeeping) are declared in their own files.
    ''' </summary>
    Partial Public Class StationSettings
        Public Const SettingName As String = "StationSettings"

        Public Property MainLogs As New LogFileSettings
        Public Property AdvertLogs As New LogFileSettings
        Public Property Scheduling As New SchedulingSettings

        ''' <summary>
        ''' The station's settings as stored, defaults where nothing is.
        ''' </summary>
        Public Shared Function Read(database As MyriadDatabase, stationId As Integer) As StationSettings
            Dim settings As New StationSettings
            Using connection As SqlConnection = database.OpenConnection()
                Dim json As String = CStr(ScalarAsync(connection, "SELECT Value FROM Settings WHERE StationId = @station AND Name = @name", "@station", stationId, "@name", SettingName).GetAwaiter.GetResult())
                If json > "" Then JsonConvert.PopulateObject(json, settings)
            End Using
            ReadByStation(stationId) = settings
            Return settings
        End Function

        ''' <summary>
        ''' Where a kind of log file (main or advert) is found. FilePath is a pattern whose parts in
        ''' braces are .NET date formats filled from the log's date, e.g. /logs/main/{yyyy-MM-dd}.txt
        ''' or /logs/ads/{yyMMdd}.log; several patterns are separated by ';'.
        ''' </summary>
        Public Class LogFileSettings
            Public Property IsImportEnabled As Boolean
            Public Property FilePath As String = ""
            ''' <summary>Names (and the days that files hold) are UTC dates rather than local ones.</summary>
            Public Property UseUTCForFilenames As Boolean

            Public ReadOnly Property HasFilePath As Boolean
                Get
                    Return FilePath > ""
                End Get
            End Property

            ''' <summary>
            ''' The file names for a date, one per pattern; the caller gives the date in UTC or
            ''' local time as UseUTCForFilenames says.
            ''' </summary>
            Public Function GetFilenames(logDate As Date) As List(Of String)
                Return FilePath.Split({";"c}, StringSplitOptions.RemoveEmptyEntries).
                    Select(Function(pattern) Regex.Replace(pattern.Trim, "\{([^}]+)\}", Function(m) logDate.ToString(m.Groups(1).Value, CultureInfo.InvariantCulture))).ToList
            End Function

            ''' <summary>
            ''' The files that hold a date's log: those of GetFilenames that exist.
            ''' </summary>
            Public Function GetRelatedFilenames(logDate As Date) As List(Of String)
                Return GetFilenames(logDate).Where(AddressOf IO.File.Exists).ToList
            End Function
        End Class

        Public Class SchedulingSettings
            ''' <summary>The station's own advert scheduler fills the breaks, rather than advert log files.</summary>
            Public Property ScheduleAdverts As Boolean
        End Class
    End Class

End Namespace
