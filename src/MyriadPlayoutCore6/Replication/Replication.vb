Imports System.Data.SqlClient
Imports System.IO
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6

Namespace MyriadPlayoutCore6.Replication

    ''' <summary>
    ''' One side of a replication: a playout database reached directly, or through its system's REST
    ''' service (which serves the same class). A media id names the same item on both sides.
    ''' </summary>
    Public Interface IReplicationPartner
        ''' <summary>
        ''' The user the partner acts as; ReplicationClient does not read it, so it is set and used
        ''' by whoever creates and serves the partner.
        ''' </summary>
        Property MyriadUser As MyriadUser
        ''' <summary>Whether content may be sent to (taken from) this partner.</summary>
        Property CanUploadContent As Boolean
        ''' <summary>
        ''' ReplicationClient checks these two flags only on its remote partner: GetDirection turns
        ''' an upload into no transfer when CanUploadContent is False, and a download when
        ''' CanDownloadContent is False, and station replication stops with a warning without
        ''' CanDownloadContent.
        ''' </summary>
        Property CanDownloadContent As Boolean
        ''' <summary>The station that OpenStationAsync opened.</summary>
        ReadOnly Property Station As StationInfo
        ''' <summary>
        ''' ReplicationClient does not call this; a caller can use it to check that the partner
        ''' answers before it opens a station.
        ''' </summary>
        Function OpenDatabaseAsync() As Task(Of BooleanResult)
        Function ReadStationsAsync(params As MyriadDatabaseBase.ReadStationsParams) As Task(Of ObjectResult(Of List(Of StationInfo)))
        ''' <summary>
        ''' Must succeed on the remote partner before ReplicateWithRemoteAsync runs media or log
        ''' steps, because those read Station.AttributesId and Station.StationId from it; the client
        ''' itself opens only the local station.
        ''' </summary>
        Function OpenStationAsync(stationId As Integer) As Task(Of BooleanResult)
        Function WriteStationAsync(station As StationInfo) As Task(Of BooleanResult)
        ''' <summary>The media items in the id range (0: open), each with its attributes of attributesStationId.</summary>
        Function ReadMediaAsync(firstMediaId As Integer, lastMediaId As Integer, attributesStationId As Integer) As Task(Of ObjectResult(Of List(Of MediaItem)))
        ''' <summary>
        ''' Writes the item as a transport file at fileName; TransferAsync hands that same file to
        ''' the other partner's ImportTransportFileAsync.
        ''' </summary>
        Function ExportTransportFileAsync(mediaId As Integer, fileName As String) As Task(Of BooleanResult)
        ''' <summary>The item keeps editedDateUtc (its source's), as does a log hour written.</summary>
        Function ImportTransportFileAsync(mediaId As Integer, fileName As String, editedDateUtc As Date) As Task(Of BooleanResult)
        ''' <summary>Replaces the item's attributes of attributesStationId.</summary>
        Function WriteAttributesAsync(mediaId As Integer, attributesStationId As Integer, attributes As List(Of ItemAttribute)) As Task(Of BooleanResult)
        ''' <summary>
        ''' Returns every item of the whole hours from firstHourUtc to lastHourUtc;
        ''' ReplicationClient groups them by HourStartDateTimeUtc to compare hour by hour.
        ''' </summary>
        Function ReadLogAsync(stationId As Integer, firstHourUtc As Date, lastHourUtc As Date) As Task(Of ObjectResult(Of List(Of LogItem)))
        ''' <summary>
        ''' Replaces the hour with items; ReplicationClient passes the newest EditedDateUtc of the
        ''' source hour, so both sides then show the same edit time.
        ''' </summary>
        Function WriteLogHourAsync(stationId As Integer, hourUtc As Date, items As List(Of LogItem), editedDateUtc As Date) As Task(Of BooleanResult)
        ''' <summary>
        ''' ReplicationClient matches users of the two partners by Username.
        ''' </summary>
        Function ReadUsersAsync() As Task(Of ObjectResult(Of List(Of MyriadUser)))
        Function WriteUserAsync(user As MyriadUser) As Task(Of BooleanResult)
        ''' <summary>When the group's last replication started; Nothing before its first.</summary>
        Function ReadReplicationInfoAsync(groupName As String) As Task(Of ObjectResult(Of Date?))
        ''' <summary>Remembers it, when the database stores replication information.</summary>
        Function WriteReplicationInfoAsync(groupName As String, startedUtc As Date) As Task(Of BooleanResult)
    End Interface

    ''' <summary>
    ''' A playout database (and its security database) as a partner. Each operation takes what it
    ''' works on as arguments, keeping no state, so the REST service can serve it to any client.
    ''' </summary>
    Public Class MyriadDatabaseReplicationPartner : Implements IReplicationPartner

        Public ReadOnly Property Database As MyriadDatabase
        ''' <summary>
        ''' Used only by the two user methods; every other operation goes through Database.
        ''' </summary>
        Public ReadOnly Property DirectoryDatabase As DirectoryDatabase
        Public Property MyriadUser As MyriadUser Implements IReplicationPartner.MyriadUser
        Public Property CanUploadContent As Boolean Implements IReplicationPartner.CanUploadContent
        Public Property CanDownloadContent As Boolean Implements IReplicationPartner.CanDownloadContent
        ''' <summary>
        ''' Nothing until OpenStationAsync succeeds; a failed open sets it back to Nothing.
        ''' </summary>
        Public ReadOnly Property Station As StationInfo Implements IReplicationPartner.Station
        ''' <summary>
        ''' Prefix of the database setting that holds a group's last start; for the group "North"
        ''' the key is "ReplicationInfo.North".
        ''' </summary>
        Private Const ReplicationInfoSetting As String = "ReplicationInfo."

        ''' <summary>
        ''' Neither database is opened here; OpenDatabaseAsync only checks that the given one
        ''' answers.
        ''' </summary>
        Public Sub New(database As MyriadDatabase, directoryDatabase As DirectoryDatabase)
            Me.Database = database
            Me.DirectoryDatabase = directoryDatabase
        End Sub

        ''' <summary>Runs an operation, a failure giving a result that says why.</summary>
        Private Shared Async Function TryAsync(context As String, work As Func(Of Task)) As Task(Of BooleanResult)
            ' Calling work() inside the Try means an exception thrown while the lambda builds its
            ' task is caught, as well as one from the awaited task. Either way the caller gets a
            ' failed result instead of an exception.
            Try
                Await work()
                Return New BooleanResult(True)
            Catch ex As Exception
                Return New BooleanResult(ReportError(context, ex, True), ex)
            End Try
        End Function

        ''' <summary>
        ''' Same as TryAsync for operations with a value; on failure Result is left unset and only
        ''' FailMessage and Exception are filled in.
        ''' </summary>
        Private Shared Async Function TryReadAsync(Of T)(context As String, work As Func(Of Task(Of T))) As Task(Of ObjectResult(Of T))
            Try
                Return New ObjectResult(Of T)(Await work())
            Catch ex As Exception
                Return New ObjectResult(Of T) With {.FailMessage = ReportError(context, ex, True), .Exception = ex}
            End Try
        End Function

        ''' <summary>
        ''' The database is opened by whoever made the partner; this checks that it answers.
        ''' </summary>
        Public Function OpenDatabaseAsync() As Task(Of BooleanResult) Implements IReplicationPartner.OpenDatabaseAsync
            ' The station list is discarded; the call matters only for whether it throws.
            ' Task.FromResult wraps the synchronous read, so its exception is raised inside
            ' TryAsync's Try.
            Return TryAsync($"opening the database {Database.DatabaseName}", Function() Task.FromResult(Database.ReadStationInfos(StationInfo.StationTypeEnum.Station, False, True)))
        End Function

        Public Function ReadStationsAsync(params As MyriadDatabaseBase.ReadStationsParams) As Task(Of ObjectResult(Of List(Of StationInfo))) Implements IReplicationPartner.ReadStationsAsync
            ' Only params.StationType is passed on; the read includes the same flags as
            ' OpenDatabaseAsync.
            Return TryReadAsync("reading the stations", Function() Task.FromResult(Database.ReadStationInfos(params.StationType, False, True)))
        End Function

        Public Async Function OpenStationAsync(stationId As Integer) As Task(Of BooleanResult) Implements IReplicationPartner.OpenStationAsync
            ' A missing station gives Nothing here and so a failed result naming the id, rather
            ' than an exception.
            _Station = Await Database.ReadStationInfoAsync(stationId, True)
            Return If(_Station Is Nothing, New BooleanResult($"the database has no station {stationId}"), New BooleanResult(True))
        End Function

        ''' <summary>
        ''' Adds the station under the next free id, as a station of its own (no parent, its own
        ''' attributes), since the ids it names belong to the other database.
        ''' </summary>
        Public Function WriteStationAsync(station As StationInfo) As Task(Of BooleanResult) Implements IReplicationPartner.WriteStationAsync
            Return TryAsync($"adding the station {station.StationName}",
                Async Function()
                    Using connection As SqlConnection = Database.OpenConnection()
                        ' The new id is computed inside the INSERT from the current maximum: with
                        ' ids 1, 2 and 5 the station gets 6, and with an empty table ISNULL turns
                        ' the missing maximum into 0, giving 1. The extra arguments are name/value
                        ' pairs for the parameters.
                        Await ExecuteAsync(connection, "INSERT INTO Stations (StationId, StationName, StationReference, StationType, IsEnabled) SELECT ISNULL(MAX(StationId), 0) + 1, @name, @reference, @type, @enabled FROM Stations",
                                           "@name", station.StationName, "@reference", station.StationReference, "@type", CInt(station.StationType), "@enabled", station.IsEnabled)
                    End Using
                End Function)
        End Function

        Public Function ReadMediaAsync(firstMediaId As Integer, lastMediaId As Integer, attributesStationId As Integer) As Task(Of ObjectResult(Of List(Of MediaItem))) Implements IReplicationPartner.ReadMediaAsync
            ' ItemAttributes makes each returned item carry its Attributes, which
            ' ReplicationClient passes unchanged to the other side's WriteAttributesAsync.
            Return TryReadAsync("reading the media items",
                Async Function() (Await Database.Media.SearchMediaAsync(New SearchMediaParams With {.OverrideFirstMediaId = firstMediaId, .OverrideLastMediaId = lastMediaId,
                                                                        .AttributesStationId = attributesStationId, .AdditionalInfo = MediaItemAdditionalInfoEnum.ItemAttributes})).Items)
        End Function

        Public Async Function ExportTransportFileAsync(mediaId As Integer, fileName As String) As Task(Of BooleanResult) Implements IReplicationPartner.ExportTransportFileAsync
            ' The export reports only success or failure, so a failure is returned with a generic
            ' message naming the item.
            If Await Database.Media.ExportTransportFileAsync(mediaId, fileName, New MyriadMedia.ExportTransportFileParams, True) Then Return New BooleanResult(True)
            Return New BooleanResult($"media item {mediaId} could not be exported")
        End Function

        Public Async Function ImportTransportFileAsync(mediaId As Integer, fileName As String, editedDateUtc As Date) As Task(Of BooleanResult) Implements IReplicationPartner.ImportTransportFileAsync
            Dim result As MyriadMedia.ImportMediaFileResult = Await Database.Media.ImportTransportFileAsync(mediaId, fileName, New MyriadMedia.ImportTransportFileParams, True)
            ' A failed import is returned as is, and the edit time is then left alone.
            If Not result.Success Then Return New BooleanResult(result.FailOrExceptionMessage, result.Exception)
            ' The import stamps the item as edited now; it keeps its source's time, so that the two
            ' sides read as the same and a change made later on either side shows as newer.
            Return Await TryAsync($"dating media item {mediaId}",
                Async Function()
                    Using connection As SqlConnection = Database.OpenConnection()
                        ' If no row has this MediaId, the UPDATE changes nothing and still counts
                        ' as a success.
                        Await ExecuteAsync(connection, "UPDATE Media SET EditedDateUtc = @edited WHERE MediaId = @id", "@edited", editedDateUtc, "@id", mediaId)
                    End Using
                End Function)
        End Function

        ''' <summary>
        ''' A transport file of the item as bytes: how the REST service sends one.
        ''' </summary>
        Public Async Function ReadTransportFileAsync(mediaId As Integer) As Task(Of ObjectResult(Of Byte()))
            ' GetTempFileName creates an empty file under a unique name; it is deleted so that the
            ' export writes its own file at that name.
            Dim fileName As String = Path.GetTempFileName()
            File.Delete(fileName)
            Try
                Dim result As BooleanResult = Await ExportTransportFileAsync(mediaId, fileName)
                If Not result.IsSuccess Then Return New ObjectResult(Of Byte()) With {.FailMessage = result.FailOrExceptionMessage}
                Return New ObjectResult(Of Byte())(File.ReadAllBytes(fileName))
            Finally
                ' Runs on success, on failure and on an exception, so no temporary file is left
                ' behind.
                File.Delete(fileName)
            End Try
        End Function

        ''' <summary>
        ''' Imports a transport file sent as bytes: how the REST service receives one.
        ''' </summary>
        Public Async Function WriteTransportFileAsync(mediaId As Integer, data As Byte(), editedDateUtc As Date) As Task(Of BooleanResult)
            ' The empty file made by GetTempFileName is overwritten by WriteAllBytes, so it needs
            ' no deletion first.
            Dim fileName As String = Path.GetTempFileName()
            Try
                File.WriteAllBytes(fileName, data)
                Return Await ImportTransportFileAsync(mediaId, fileName, editedDateUtc)
            Finally
                ' The import has finished with the file by the time the Finally runs, so removing
                ' it here is safe for the call.
                File.Delete(fileName)
            End Try
        End Function

        Public Function WriteAttributesAsync(mediaId As Integer, attributesStationId As Integer, attributes As List(Of ItemAttribute)) As Task(Of BooleanResult) Implements IReplicationPartner.WriteAttributesAsync
            ' One batch replaces all of the station's attributes of the item: for two attributes
            ' the SQL is the DELETE followed by two INSERTs using @type0/@value0 and
            ' @type1/@value1, so each row's parameter names are distinct. With an empty list only
            ' the DELETE runs, which clears that station's attributes.
            Dim sql As String = "DELETE FROM ItemAttributes WHERE MediaId = @id AND AttributesStationId = @station"
            Dim values As New List(Of Object) From {"@id", mediaId, "@station", attributesStationId}
            For i As Integer = 0 To attributes.Count - 1
                sql &= $"; INSERT INTO ItemAttributes (MediaId, AttributesStationId, AttributeType, Value) VALUES (@id, @station, @type{i}, @value{i})"
                values.AddRange({$"@type{i}", CInt(attributes(i).AttributeType), $"@value{i}", attributes(i).Value})
            Next
            Return TryAsync($"writing the attributes of media item {mediaId}",
                Async Function()
                    Using connection As SqlConnection = Database.OpenConnection()
                        ' The SQL and values are built once, before the lambda; the batch is sent
                        ' on a single connection.
                        Await ExecuteAsync(connection, sql, values.ToArray)
                    End Using
                End Function)
        End Function

        ''' <summary>
        ''' Throws instead of returning Nothing; callers use it inside TryReadAsync or TryAsync
        ''' lambdas, which turn the exception into a failed result naming the station.
        ''' </summary>
        Private Function GetLog(stationId As Integer) As MyriadLog
            Dim log As MyriadLog = Database.GetSharedPlayoutLog(stationId, True)
            If log Is Nothing Then Throw New ArgumentException($"the database has no station {stationId}")
            Return log
        End Function

        Public Function ReadLogAsync(stationId As Integer, firstHourUtc As Date, lastHourUtc As Date) As Task(Of ObjectResult(Of List(Of LogItem))) Implements IReplicationPartner.ReadLogAsync
            ' The range runs from the first index of firstHourUtc's hour start to the last index
            ' of lastHourUtc's hour, so both end hours are read whole.
            Return TryReadAsync($"reading the log of station {stationId}",
                Function() GetLog(stationId).ReadItemsAsync(MyriadLog.GetSequenceWithHourStartIndex(firstHourUtc), MyriadLog.GetSequenceWithLastIndex(lastHourUtc), ""))
        End Function

        Public Function WriteLogHourAsync(stationId As Integer, hourUtc As Date, items As List(Of LogItem), editedDateUtc As Date) As Task(Of BooleanResult) Implements IReplicationPartner.WriteLogHourAsync
            ' The merged flag follows the hour-start item in items; MergeAdverts keeps the
            ' source's hour start, so the flag written is always the source side's.
            Dim merged As Boolean = items.Any(Function(i) i.ItemType = MyriadCore6.MyriadItemTypes.HourStart AndAlso i.AdvertsMerged)
            ' The u format gives the hour in sortable universal form in the failure message.
            Return TryAsync($"writing the log hour {hourUtc:u} of station {stationId}", Function() GetLog(stationId).WriteHourAsync(hourUtc, items, merged, editedDateUtc))
        End Function

        Public Function ReadUsersAsync() As Task(Of ObjectResult(Of List(Of MyriadUser))) Implements IReplicationPartner.ReadUsersAsync
            ' The lambda returns the directory's task directly, so its exception is still caught
            ' by TryReadAsync.
            Return TryReadAsync("reading the users", Function() DirectoryDatabase.ReadUsersAsync())
        End Function

        Public Function WriteUserAsync(user As MyriadUser) As Task(Of BooleanResult) Implements IReplicationPartner.WriteUserAsync
            Return TryAsync($"writing the user {user.Username}", Function() DirectoryDatabase.WriteUserAsync(user))
        End Function

        Public Function ReadReplicationInfoAsync(groupName As String) As Task(Of ObjectResult(Of Date?)) Implements IReplicationPartner.ReadReplicationInfoAsync
            Return TryReadAsync("reading the replication information",
                Function()
                    ' An empty setting means the group has not replicated yet, and Nothing makes
                    ' ReplicateMediaAsync send all media. Parsing with the invariant culture reads
                    ' back the exact format written in WriteReplicationInfoAsync, milliseconds
                    ' included.
                    Dim value As String = Database.DatabaseSettings(ReplicationInfoSetting & groupName, "")
                    Return Task.FromResult(If(value = "", Nothing, New Date?(Date.Parse(value, Globalization.CultureInfo.InvariantCulture))))
                End Function)
        End Function

        Public Function WriteReplicationInfoAsync(groupName As String, startedUtc As Date) As Task(Of BooleanResult) Implements IReplicationPartner.WriteReplicationInfoAsync
            Return TryAsync("writing the replication information",
                Function()
                    ' When the database is set not to store replication information, nothing is
                    ' written and the call still succeeds. ReadReplicationInfoAsync then keeps
                    ' returning Nothing, so ChangedMedia keeps acting like a first replication.
                    If Database.DatabaseSettings.Remote.StoreReplicationInformation Then
                        Database.DatabaseSettings(ReplicationInfoSetting & groupName, "") = startedUtc.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
                    End If
                    ' The setting is written synchronously, so an already completed task is
                    ' returned.
                    Return Task.CompletedTask
                End Function)
        End Function

    End Class

    ''' <summary>
    ''' A remote system's REST service: each operation calls the one of that name of the partner it
    ''' serves; transport files travel as bytes.
    ''' </summary>
    Public Class ResReplicationPartner : Implements IReplicationPartner

        ''' <summary>
        ''' Every operation except OpenStationAsync goes out through this client as a call named
        ''' after a method of the served MyriadDatabaseReplicationPartner.
        ''' </summary>
        Public ReadOnly Property Client As ResClient
        Public Property MyriadUser As MyriadUser Implements IReplicationPartner.MyriadUser
        Public Property CanUploadContent As Boolean Implements IReplicationPartner.CanUploadContent
        Public Property CanDownloadContent As Boolean Implements IReplicationPartner.CanDownloadContent
        ''' <summary>
        ''' Nothing until OpenStationAsync finds the station in the remote list.
        ''' </summary>
        Public ReadOnly Property Station As StationInfo Implements IReplicationPartner.Station

        Public Sub New(client As ResClient)
            Me.Client = client
        End Sub

        Public Function OpenDatabaseAsync() As Task(Of BooleanResult) Implements IReplicationPartner.OpenDatabaseAsync
            ' The method name goes over the wire as the operation to run; the remote result
            ' arrives already in result form, failure message included.
            Return Client.CallAsync(Of BooleanResult)(NameOf(OpenDatabaseAsync))
        End Function

        Public Function ReadStationsAsync(params As MyriadDatabaseBase.ReadStationsParams) As Task(Of ObjectResult(Of List(Of StationInfo))) Implements IReplicationPartner.ReadStationsAsync
            Return Client.CallAsync(Of ObjectResult(Of List(Of StationInfo)))(NameOf(ReadStationsAsync), params)
        End Function

        ''' <summary>
        ''' The service keeps no session, so the station is only looked up, to be named in later calls.
        ''' </summary>
        Public Async Function OpenStationAsync(stationId As Integer) As Task(Of BooleanResult) Implements IReplicationPartner.OpenStationAsync
            ' The service keeps no opened station, so the station is looked up in the list of all
            ' stations.
            Dim stations As ObjectResult(Of List(Of StationInfo)) = Await ReadStationsAsync(New MyriadDatabaseBase.ReadStationsParams(StationInfo.StationTypeEnum.Station))
            _Station = stations.Result?.FirstOrDefault(Function(s) s.StationId = stationId)
            ' If the read failed, Result is Nothing, _Station stays Nothing and the read's
            ' FailMessage is returned. If the read succeeded without a match, FailMessage is
            ' Nothing and the message naming the id is used instead.
            If _Station Is Nothing Then Return New BooleanResult(If(stations.FailMessage, $"the remote database has no station {stationId}"))
            Return New BooleanResult(True)
        End Function

        Public Function WriteStationAsync(station As StationInfo) As Task(Of BooleanResult) Implements IReplicationPartner.WriteStationAsync
            Return Client.CallAsync(Of BooleanResult)(NameOf(WriteStationAsync), station)
        End Function

        Public Function ReadMediaAsync(firstMediaId As Integer, lastMediaId As Integer, attributesStationId As Integer) As Task(Of ObjectResult(Of List(Of MediaItem))) Implements IReplicationPartner.ReadMediaAsync
            Return Client.CallAsync(Of ObjectResult(Of List(Of MediaItem)))(NameOf(ReadMediaAsync), firstMediaId, lastMediaId, attributesStationId)
        End Function

        Public Async Function ExportTransportFileAsync(mediaId As Integer, fileName As String) As Task(Of BooleanResult) Implements IReplicationPartner.ExportTransportFileAsync
            ' A file name cannot cross the wire, so the bytes come from the served partner's
            ' ReadTransportFileAsync and are written locally at fileName; no bytes means a
            ' failure.
            Dim result As ObjectResult(Of Byte()) = Await Client.CallAsync(Of ObjectResult(Of Byte()))(NameOf(MyriadDatabaseReplicationPartner.ReadTransportFileAsync), mediaId)
            If result.Result Is Nothing Then Return New BooleanResult(result.FailOrExceptionMessage)
            File.WriteAllBytes(fileName, result.Result)
            Return New BooleanResult(True)
        End Function

        Public Function ImportTransportFileAsync(mediaId As Integer, fileName As String, editedDateUtc As Date) As Task(Of BooleanResult) Implements IReplicationPartner.ImportTransportFileAsync
            ' The whole file is read into memory and sent as bytes to WriteTransportFileAsync,
            ' which imports it from a temporary file on the service side.
            Return Client.CallAsync(Of BooleanResult)(NameOf(MyriadDatabaseReplicationPartner.WriteTransportFileAsync), mediaId, File.ReadAllBytes(fileName), editedDateUtc)
        End Function

        Public Function WriteAttributesAsync(mediaId As Integer, attributesStationId As Integer, attributes As List(Of ItemAttribute)) As Task(Of BooleanResult) Implements IReplicationPartner.WriteAttributesAsync
            ' The attribute list is sent as is; the service runs the DELETE and INSERT batch
            ' against its own database.
            Return Client.CallAsync(Of BooleanResult)(NameOf(WriteAttributesAsync), mediaId, attributesStationId, attributes)
        End Function

        Public Function ReadLogAsync(stationId As Integer, firstHourUtc As Date, lastHourUtc As Date) As Task(Of ObjectResult(Of List(Of LogItem))) Implements IReplicationPartner.ReadLogAsync
            Return Client.CallAsync(Of ObjectResult(Of List(Of LogItem)))(NameOf(ReadLogAsync), stationId, firstHourUtc, lastHourUtc)
        End Function

        Public Function WriteLogHourAsync(stationId As Integer, hourUtc As Date, items As List(Of LogItem), editedDateUtc As Date) As Task(Of BooleanResult) Implements IReplicationPartner.WriteLogHourAsync
            Return Client.CallAsync(Of BooleanResult)(NameOf(WriteLogHourAsync), stationId, hourUtc, items, editedDateUtc)
        End Function

        Public Function ReadUsersAsync() As Task(Of ObjectResult(Of List(Of MyriadUser))) Implements IReplicationPartner.ReadUsersAsync
            Return Client.CallAsync(Of ObjectResult(Of List(Of MyriadUser)))(NameOf(ReadUsersAsync))
        End Function

        Public Function WriteUserAsync(user As MyriadUser) As Task(Of BooleanResult) Implements IReplicationPartner.WriteUserAsync
            Return Client.CallAsync(Of BooleanResult)(NameOf(WriteUserAsync), user)
        End Function

        Public Function ReadReplicationInfoAsync(groupName As String) As Task(Of ObjectResult(Of Date?)) Implements IReplicationPartner.ReadReplicationInfoAsync
            ' The service reads its own database setting, so the date comes from the remote side's
            ' stored information.
            Return Client.CallAsync(Of ObjectResult(Of Date?))(NameOf(ReadReplicationInfoAsync), groupName)
        End Function

        Public Function WriteReplicationInfoAsync(groupName As String, startedUtc As Date) As Task(Of BooleanResult) Implements IReplicationPartner.WriteReplicationInfoAsync
            ' Whether anything is stored depends on the remote database's
            ' StoreReplicationInformation setting.
            Return Client.CallAsync(Of BooleanResult)(NameOf(WriteReplicationInfoAsync), groupName, startedUtc)
        End Function

    End Class

End Namespace
