' Console command handlers that work on one station's playout log: exporting log items to files,
' scheduling or merging adverts, removing hours or advert items, writing recorded advert items out
' as XML, auto-scheduling and importing main and advert logs. Each Friend function resolves a
' station id, either from a valid /StationId argument or from the only station in the database. It
' then opens that station's log through SetPlayoutLog, runs its one operation, clears the
' module-level log and usually records a metrics event, returning 0 for success and -1 for
' failure. Because _PlayoutLog is declared WithEvents, hour-change events raised while a command
' runs are forwarded as topic messages on the station's topic, which SetPlayoutLog subscribes to
' first. All commands share the same module field and the shared Progress tracker, so each command
' replaces whatever the previous one left there.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.CommonMethods
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Localisation.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Adverts
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.ILog
Imports GaldeLio.MyriadDatabaseCore6.MyriadLog
Imports GaldeLio.MyriadDatabaseCore6.MyriadLog.DeleteHoursParams
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadDatabaseCore6.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadCore6.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.My.Resources

Namespace MyriadUtilityCL6
''' <summary>
''' Stateless apart from the one log field below, so every command must open its own log before
''' using _PlayoutLog.
''' </summary>
Public Module LogActions

#Region "Private Methods"

    ''' <summary>
    ''' Log of the station the current command works on. WithEvents means that assigning a log wires
    ''' up the Handles clause on the hour-change handler, and setting the field back to Nothing at
    ''' the end of each command unhooks it again.
    ''' </summary>
    Private WithEvents _PlayoutLog As MyriadLog

    ''' <summary>
    ''' The field is assigned before the topic subscription so the event handler is attached from
    ''' the start. The subscription only happens when both cloud storage settings and a messaging
    ''' provider exist, and it is awaited synchronously so the topic is in place before the caller
    ''' starts changing the log.
    ''' </summary>
    Private Sub SetPlayoutLog(playoutLog As MyriadLog)
        _PlayoutLog = playoutLog

        If AzureStorage.CurrentSettings IsNot Nothing AndAlso AzureMessagingProvider IsNot Nothing Then
            ' The topic key is the station id rendered culture-invariantly (station 12 gives
            ' "12"), so the same key is built here and in the event handler whatever the machine's
            ' culture.
            Dim requiredTopic As New TopicStructure(TopicStructure.TopicEnum.StationId, ToInvariantString(playoutLog.StationId))

            ' GetAwaiter.GetResult blocks this thread until the subscription completes, and a
            ' failure surfaces here as the original exception rather than an AggregateException.
            AzureMessagingProvider.AddTopicAsync(Nothing, New List(Of TopicStructure) From {requiredTopic}).GetAwaiter.GetResult()
        End If
    End Sub

    ''' <summary>
    ''' Async Sub, so the log that raises the event does not wait for the message to be sent; the
    ''' send completes in the background after the first Await.
    ''' </summary>
    Private Async Sub _PlayoutLog_HoursChangedEvent(sender As ILog, e As ILog.LogHoursChangedEventArgs) Handles _PlayoutLog.HoursChangedEvent
        ' Changes flagged as received from messaging are not sent back out, so a change that
        ' arrived over a topic is not echoed onto that topic again; without a sender or provider
        ' there is nothing to route.
        If e.IsReceivedMessage OrElse sender Is Nothing OrElse AzureMessagingProvider Is Nothing Then Exit Sub

        ' Same station-id topic that SetPlayoutLog subscribed to, so other listeners on this
        ' station receive the change.
        Dim requiredTopic As New TopicStructure(TopicStructure.TopicEnum.StationId, ToInvariantString(sender.StationId))
        Dim newMessage As New LogHoursChangedMessage With {
            .LogHoursChangedEventArgs = e
        }

        ' The whole event args object travels inside the message, so receivers see the same hour
        ' range and flags the local log reported.
        Await AzureMessagingProvider.SendTopicMessageAsync(requiredTopic, newMessage)
    End Sub

#End Region

#Region "Export Log"

    ''' <summary>
    ''' Two modes: with a destination file name, the whole range goes into that single file; with
    ''' only a destination folder, one file per day is written there, named from the station's main
    ''' log settings. Unlike the other commands this one is synchronous, and it returns 0, or -1
    ''' when a station cannot be resolved, a save fails or a day has no items.
    ''' </summary>
    Friend Function ExportLog(startDateLocal As DateTime, endDateLocal As DateTime, destFileName As String, destfilepath As String) As Integer
        ' In Visual Basic, comparing a string with > "" treats Nothing as empty, so this picks the
        ' file name only when it has text and otherwise shows the folder.
        Console.WriteLine(PlayoutStringResources.ExportingFromValueToValueToValueText, startDateLocal.ToString("g"), endDateLocal.ToString("g"), If(destFileName > "", destFileName, destfilepath))

        Dim myriadDatabase = _MyriadDatabase

        ' The following block always runs, since the id was just set to -1; it only takes the
        ' /StationId value when the database knows that station.
        Dim commandLineStationId = -1
        If commandLineStationId < 0 Then
            Dim stationIdArg = GetArgStringSection(Environment.GetCommandLineArgs(), "/StationId")
            If stationIdArg > "" Then
                Console.WriteLine(String.Format(PlayoutStringResources.CheckingCommandLineStationValueExistsEllipsisText, stationIdArg))
                ' Val reads the leading number of the argument, so "12abc" gives 12 and "abc"
                ' gives 0, and the converted id is then checked against the known stations.
                If myriadDatabase.Stations.ContainsKey(CInt(Val(stationIdArg))) Then
                    commandLineStationId = CInt(Val(stationIdArg))
                Else
                    stationIdArg = ""
                End If
            End If
        End If

        ' Fallback when no valid /StationId was given: with exactly one station in the database
        ' that station is used; with several, their ids and names are only listed for the user.
        Dim stationId = commandLineStationId
        If stationId < 0 Then
            Dim availableStations = ""
            Dim stations = myriadDatabase.ReadStationInfos(StationInfo.StationTypeEnum.Station, True, True)
            If stations IsNot Nothing AndAlso stations.Count > 0 Then
                availableStations = String.Join(", ", stations.Select(Function(d) $"{d.StationId} ('{d.StationName}')"))
                If stations.Count = 1 Then
                    stationId = stations.First.StationId
                End If
            End If

            ' Still no station: explain, list the choices, log an exit metric and wait for a key
            ' before returning -1, all before any log has been opened.
            If stationId < 0 Then
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine()
                Console.WriteLine(PlayoutStringResources.ExitNeedToSpecifyStationToOpenUsingCommandLineStationIdText)
                Console.WriteLine()
                Console.ResetColor()

                If availableStations > "" Then
                    Console.ForegroundColor = ConsoleColor.Yellow
                    Console.WriteLine(PlayoutStringResources.AvailableStationsAreValueText, availableStations)
                    Console.WriteLine()
                    Console.ResetColor()
                End If

                AppMetrics.TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "noStationId"), Nothing)

                BRDebug.ExitMethod("No stations found")
                WaitForAnyKey()

                Return -1
            End If
        End If

        Console.WriteLine(PlayoutStringResources.ConnectingToStationValueEllipsisText, stationId)
        ' A fresh tracker is put in the shared Progress before the log is opened; the
        ' ScheduledLogFile instances below report through it.
        Progress = New ProgressClassTracker
        ' Opening the log also wires up the hour-change forwarding and topic subscription
        ' described above.
        SetPlayoutLog(myriadDatabase.GetSharedPlayoutLog(stationId, _CMDLineSilent))

        ' Plain case-insensitive substring test on the full command line, so the switch is
        ' recognised anywhere, including inside a longer token.
        Dim useExternalReference = (Environment.CommandLine.IndexOf("/UseExternalReference", StringComparison.InvariantCultureIgnoreCase) >= 0)

        Dim exportReturnCode = 0

        If destFileName > "" Then
            Console.WriteLine(DatabaseResources.ReadingLogItemsEllipsisText)
            ' Both bounds are converted from local time to UTC before the sequence helpers build
            ' the read range, and all additional item info is requested so the file writer has
            ' everything it needs.
            Dim logItems = _PlayoutLog.ReadItems(GetSequenceWithHourStartIndex(startDateLocal.ToUniversalTime), GetSequenceWithLastIndex(endDateLocal.ToUniversalTime), MyriadCore6.LogItemAdditionalInfoEnum.All, "", _CMDLineSilent)

            ' An empty or missing read writes nothing and leaves the return code at 0, printing no
            ' result line in this mode.
            If logItems IsNot Nothing AndAlso logItems.Count > 0 Then

                ' A new file object per export, bound to the station and carrying the
                ' external-reference choice and the shared progress tracker.
                Dim logFile = New ScheduledLogFile(_MyriadDatabase, stationId, useExternalReference, Progress)

                For Each logItem In logItems
                    logFile.AddLogItem(logItem, False, True, False)
                Next

                Console.WriteLine(PlayoutStringResources.WritingLogItemsToValueEllipsisText, destFileName)

                ' Saved as the Prime file type with the range start in UTC; a False result becomes
                ' the -1 return code and a red result line.
                Dim result = logFile.SaveLogItemsToFile(destFileName, startDateLocal.ToUniversalTime, False, ScheduledLogFile.SaveLogFileTypeEnum.Prime, _CMDLineSilent)

                If result Then
                    exportReturnCode = 0
                    Console.ForegroundColor = ConsoleColor.Green
                Else
                    exportReturnCode = -1
                    Console.ForegroundColor = ConsoleColor.Red
                End If

                Console.WriteLine()
                Console.WriteLine(PlayoutStringResources.ResultColonValueText, If(result, GeneralResources.SuccessText, GeneralResources.FailedExclText))

                Console.ResetColor()

                ' The Boolean result and the extension are stored as strings in the metric
                ' properties, so success appears as "True".
                Dim properties As New Dictionary(Of String, String) From {{"mode", "exportFile"}, {"result", result}, {"fileType", IO.Path.GetExtension(destFileName)}}

                AppMetrics.TrackEvent("LogExported", properties, Nothing)

                logFile = Nothing
            End If

        Else
            ' Main log file names can be based on UTC or local dates, so the day loop below runs
            ' in whichever time base the file names use.
            Dim isUTCMainLogs = _PlayoutLog.StationSettings.MainLogs.UseUTCForFilenames
            ' IIf evaluates both branches and returns an Object, which is converted back to Date
            ' here; the chosen value decides which day each output file belongs to.
            Dim startDateCheck As Date = IIf(isUTCMainLogs, startDateLocal.ToUniversalTime, startDateLocal)
            Dim endDateCheck As Date = IIf(isUTCMainLogs, endDateLocal.ToUniversalTime, endDateLocal)

            ' Only successful saves are counted; the count goes into the metrics event after the
            ' loop.
            Dim filesExportedCount As Integer = 0

            Dim sourceDateCursor As DateTime = startDateCheck

            ' Worked example: start at 14:30 on day 1 and end at 10:00 on day 3. The first pass
            ' covers day 1 from 14:30 to 23:59:59. The cursor then moves to midnight of day 2, and
            ' that pass covers the full day. The third pass covers day 3 from 00:00 to 10:00. The
            ' cursor then reaches midnight of day 4, which is past the end, so the loop stops.
            Do While sourceDateCursor <= endDateCheck
                Dim recordStartDate As DateTime = sourceDateCursor

                ' Every day after the first starts at midnight; only the first day keeps the
                ' requested start time.
                If recordStartDate.Date > startDateCheck.Date Then recordStartDate = recordStartDate.Date

                ' Default end of a day is one second before the next midnight, so consecutive days
                ' do not overlap.
                Dim recordEndDate As DateTime = sourceDateCursor.Date.AddHours(24).AddSeconds(-1)

                ' On the final day the end is clipped to the requested end time.
                If recordEndDate.Date = endDateCheck.Date Then recordEndDate = endDateCheck

                Console.Write(PlayoutStringResources.ReadingExportingLogItemsForValueToValueEllipsisText, recordStartDate.ToString("g"), recordEndDate.ToString("g"))

                ' When the dates are already UTC (Kind Utc), ToUniversalTime leaves them
                ' unchanged; local dates are converted before the read range is built.
                Dim logItems = _PlayoutLog.ReadItems(GetSequenceWithHourStartIndex(recordStartDate.ToUniversalTime), GetSequenceWithLastIndex(recordEndDate.ToUniversalTime), MyriadCore6.LogItemAdditionalInfoEnum.All, "", _CMDLineSilent)

                If logItems IsNot Nothing AndAlso logItems.Count > 0 Then

                    Dim logFile = New ScheduledLogFile(_MyriadDatabase, stationId, useExternalReference, Progress)

                    For Each logItem In logItems
                        logFile.AddLogItem(logItem, False, True, False)
                    Next

                    ' The settings are asked for file names for the cursor's day. Only the file
                    ' name part of the first result is kept, and it is placed in the destination
                    ' folder instead of the configured folder.
                    Dim fileNames = _PlayoutLog.StationSettings.MainLogs.GetFilenames(If(isUTCMainLogs, sourceDateCursor.ToUniversalTime, sourceDateCursor))
                    ' If the settings produce no file name for this day, the day is skipped: it
                    ' counts neither as a success nor as a failure.
                    If fileNames.Count > 0 Then
                        Dim fileName = IO.Path.Combine(destfilepath, IO.Path.GetFileName(fileNames(0)))

                        ' Progress output is not silenced for per-day saves, whatever the silent
                        ' switch says.
                        Dim result = logFile.SaveLogItemsToFile(fileName, sourceDateCursor.ToUniversalTime, False, ScheduledLogFile.SaveLogFileTypeEnum.Prime, False)

                        If result Then
                            filesExportedCount += 1
                            Console.ForegroundColor = ConsoleColor.Green
                        Else
                            ' One failed day marks the whole export as failed, but later days are
                            ' still attempted.
                            exportReturnCode = -1
                            Console.ForegroundColor = ConsoleColor.Red
                        End If

                        Console.WriteLine(If(result, GeneralResources.SuccessText, GeneralResources.FailedExclText))

                        Console.ResetColor()

                        logFile = Nothing
                    End If
                Else
                    ' A day with no items also fails the export, and the loop goes on to the next
                    ' day.
                    Console.ForegroundColor = ConsoleColor.Red
                    exportReturnCode = -1
                    Console.WriteLine(PlayoutStringResources.NoItemsReadFromLogText)
                    Console.ResetColor()
                End If

                ' The cursor always advances to the next midnight rather than by 24 hours from its
                ' current value, so a mid-day start affects only the first pass.
                sourceDateCursor = sourceDateCursor.Date.AddDays(1)
            Loop

            Dim properties As New Dictionary(Of String, String) From {{"mode", "exportPath"}, {"fileType", "fromMainLogSettings"}, {"exportedFilesCount", filesExportedCount}}

            AppMetrics.TrackEvent("LogExported", properties, Nothing)
        End If

        ' Clearing the field unhooks the hour-change handler so later commands do not forward this
        ' station's events.
        _PlayoutLog = Nothing

        Return exportReturnCode
    End Function

#End Region

#Region "Schedule Adverts"

    ''' <summary>
    ''' Depending on the station's scheduling setting, this either runs the advert scheduler over
    ''' the range or merges the external advert log into it. It returns 0 when that operation
    ''' reports success and -1 otherwise.
    ''' </summary>
    Friend Async Function ScheduleAdvertsAsync(startDateLocal As DateTime, endDateLocal As DateTime) As Task(Of Integer)
        Console.WriteLine(PlayoutStringResources.SchedulingFromValueToValueText, startDateLocal.ToString("g"), endDateLocal.ToString("g"))

        Dim myriadDatabase = _MyriadDatabase

        Dim commandLineStationId = -1
        If commandLineStationId < 0 Then
            Dim stationIdArg = GetArgStringSection(Environment.GetCommandLineArgs(), "/StationId")
            If stationIdArg > "" Then
                Console.WriteLine(String.Format(PlayoutStringResources.CheckingCommandLineStationValueExistsEllipsisText, stationIdArg))
                If myriadDatabase.Stations.ContainsKey(CInt(Val(stationIdArg))) Then
                    commandLineStationId = CInt(Val(stationIdArg))
                Else
                    stationIdArg = ""
                End If
            End If
        End If

        Dim stationId = commandLineStationId
        If stationId < 0 Then
            Dim availableStations = ""
            Dim stations = myriadDatabase.ReadStationInfos(StationInfo.StationTypeEnum.Station, True, True)
            If stations IsNot Nothing AndAlso stations.Count > 0 Then
                availableStations = String.Join(", ", stations.Select(Function(d) $"{d.StationId} ('{d.StationName}')"))
                If stations.Count = 1 Then
                    stationId = stations.First.StationId
                End If
            End If

            If stationId < 0 Then
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine()
                Console.WriteLine(PlayoutStringResources.ExitNeedToSpecifyStationToOpenUsingCommandLineStationIdText)
                Console.WriteLine()
                Console.ResetColor()

                If availableStations > "" Then
                    Console.ForegroundColor = ConsoleColor.Yellow
                    Console.WriteLine(PlayoutStringResources.AvailableStationsAreValueText, availableStations)
                    Console.WriteLine()
                    Console.ResetColor()
                End If

                AppMetrics.TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "noStationId"), Nothing)

                BRDebug.ExitMethod("No stations found")
                WaitForAnyKey()

                Return -1
            End If
        End If

        Console.WriteLine(PlayoutStringResources.ConnectingToStationValueEllipsisText, stationId)
        ' The tracker is created with a caption, and its first action is handed to the advert
        ' scheduler below as its progress target.
        Progress = New ProgressClassTracker(ItemTypeResources.SchedulingAdvertsText)

        SetPlayoutLog(myriadDatabase.GetSharedPlayoutLog(stationId, _CMDLineSilent))

        Dim success = False

        ' Both bounds are converted to UTC once here and used by either branch.
        Dim advertStartDateUtc = startDateLocal.ToUniversalTime
        Dim advertEndDateUtc = endDateLocal.ToUniversalTime

        ' The station's scheduling settings decide whether adverts are generated by the scheduler
        ' or merged from an external advert log.
        If _PlayoutLog.StationSettings.Scheduling.ScheduleAdverts Then
            Dim scheduleParams As New AdvertScheduleParams(advertStartDateUtc, advertEndDateUtc, _PlayoutLog.StationId, ScheduleReasonEnum.TimeChange)

            ' The scheduler params carry a lock boundary. When that boundary falls on today's
            ' local date, it is pulled back over hours that have not yet had adverts merged, so
            ' that the scheduler can still work on those hours.
            If scheduleParams.AdvertsLockedBeforeDateTimeUtc > Date.MinValue Then
                If scheduleParams.AdvertsLockedBeforeDateTimeUtc.ToLocalTime.Date = Date.Now.Date Then
                    ' Reads today's hour-start items from local midnight up to the start of the
                    ' current hour (today's date plus the current hour count), both converted to
                    ' UTC.
                    Dim locks = Await _PlayoutLog.ReadHourStartItemsAsync(Date.Now.Date.ToUniversalTime, Date.Now.Date.AddHours(Date.Now.Hour).ToUniversalTime, Nothing, _CMDLineSilent)

                    If locks IsNot Nothing Then
                        ' With the list reversed, the walk runs from the latest hour backwards and
                        ' stops at the first hour that already has adverts merged. Example: the
                        ' boundary is 15:00 and the hours read run from 00:00 to 16:00. The 16:00
                        ' and 15:00 hours are not before the boundary. The unmerged 14:00 hour
                        ' moves it to 13:59:59, and the unmerged 13:00 hour moves it to 12:59:59.
                        ' A merged 12:00 hour then ends the walk.
                        locks.Reverse()
                        For Each lockItem In locks
                            If lockItem.AdvertsMerged Then Exit For
                            If lockItem.HourStartDateTimeUtc < scheduleParams.AdvertsLockedBeforeDateTimeUtc Then scheduleParams.AdvertsLockedBeforeDateTimeUtc = lockItem.HourStartDateTimeUtc.AddSeconds(-1)
                        Next
                    End If
                End If
            End If

            ' The same first progress action is used for both current and single progress; if the
            ' tracker has no actions, both are Nothing.
            Dim autoScheduler As IAdvertScheduler = New AdvertScheduler(_PlayoutLog.MyriadDatabase, scheduleParams) With {.CurrentProgress = Progress.Actions.FirstOrDefault, .SingleProgress = Progress.Actions.FirstOrDefault}

            Dim result = Await autoScheduler.ScheduleAdvertsAsync(Nothing)

            ' A Nothing result leaves success False, because the null-conditional yields no value
            ' for the If test.
            If result?.Result Then success = True
        Else
            ' The merge runs over the same UTC range. Reporting is turned off in silent mode and
            ' is partial otherwise, and the shared tracker receives progress.
            Dim mergeResult = Await _PlayoutLog.MergeAdvertLogAsync(New MyriadLog.MergeAdvertLogsParams(advertStartDateUtc, advertEndDateUtc, True, Nothing, ScheduleReasonEnum.Import), If(_CMDLineSilent, MyriadLog.ImportLogReportingEnum.None, MyriadLog.ImportLogReportingEnum.Partial), Progress)

            If mergeResult.Success Then success = True
        End If

        ' The log is released before the metrics are written, so nothing after this line can use
        ' _PlayoutLog.
        _PlayoutLog = Nothing
        Console.WriteLine()

        ' Hours are the raw local difference (for example 36.5). CSng of a Boolean gives -1 for
        ' True and 0 for False in Visual Basic, so the result metric is -1 on success.
        Dim properties As New Dictionary(Of String, Double) From {{"numberHoursToSchedule", (endDateLocal - startDateLocal).TotalHours}, {"result", CSng(success)}}
        AppMetrics.TrackEvent("AdvertsScheduled", Nothing, properties)

        Return If(success, 0, -1)
    End Function

#End Region

#Region "Remove Log"

    ''' <summary>
    ''' Deletes the log hours between the two local times (converted to UTC) with the Remove reason;
    ''' the Boolean outcome of the deletion becomes 0 or -1.
    ''' </summary>
    Friend Async Function RemoveLogAsync(startDateLocal As DateTime, endDateLocal As DateTime) As Task(Of Integer)
        Console.WriteLine(PlayoutStringResources.RemovingFromValueToValueText, startDateLocal.ToString("g"), endDateLocal.ToString("g"))

        Dim myriadDatabase = _MyriadDatabase

        Dim commandLineStationId = -1
        If commandLineStationId < 0 Then
            Dim stationIdArg = GetArgStringSection(Environment.GetCommandLineArgs(), "/StationId")
            If stationIdArg > "" Then
                Console.WriteLine(String.Format(PlayoutStringResources.CheckingCommandLineStationValueExistsEllipsisText, stationIdArg))
                If myriadDatabase.Stations.ContainsKey(CInt(Val(stationIdArg))) Then
                    commandLineStationId = CInt(Val(stationIdArg))
                Else
                    stationIdArg = ""
                End If
            End If
        End If

        Dim stationId = commandLineStationId
        If stationId < 0 Then
            Dim availableStations = ""
            Dim stations = myriadDatabase.ReadStationInfos(StationInfo.StationTypeEnum.Station, True, True)
            If stations IsNot Nothing AndAlso stations.Count > 0 Then
                availableStations = String.Join(", ", stations.Select(Function(d) $"{d.StationId} ('{d.StationName}')"))
                If stations.Count = 1 Then
                    stationId = stations.First.StationId
                End If
            End If

            If stationId < 0 Then
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine()
                Console.WriteLine(PlayoutStringResources.ExitNeedToSpecifyStationToOpenUsingCommandLineStationIdText)
                Console.WriteLine()
                Console.ResetColor()

                If availableStations > "" Then
                    Console.ForegroundColor = ConsoleColor.Yellow
                    Console.WriteLine(PlayoutStringResources.AvailableStationsAreValueText, availableStations)
                    Console.WriteLine()
                    Console.ResetColor()
                End If

                AppMetrics.TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "noStationId"), Nothing)

                BRDebug.ExitMethod("No stations found")
                WaitForAnyKey()

                Return -1
            End If
        End If

        Console.WriteLine(PlayoutStringResources.ConnectingToStationValueEllipsisText, stationId)
        ' In this command the log is opened before the progress tracker is replaced; the deletion
        ' below is the only user of the new tracker.
        SetPlayoutLog(myriadDatabase.GetSharedPlayoutLog(stationId, _CMDLineSilent))
        Progress = New ProgressClassTracker

        ' The station topic subscription is requested again here with the same conditions and key
        ' that SetPlayoutLog uses, before any hours are deleted.
        If AzureStorage.CurrentSettings IsNot Nothing AndAlso AzureMessagingProvider IsNot Nothing Then
            Dim requiredTopic As New TopicStructure(TopicStructure.TopicEnum.StationId, ToInvariantString(stationId))
            AzureMessagingProvider.AddTopicAsync(Nothing, New List(Of TopicStructure) From {requiredTopic}).GetAwaiter.GetResult()
        End If

        ' Hour bounds are given in UTC, and the Remove reason is passed through to the log's
        ' delete operation.
        Dim removeLogParams As New MyriadLog.DeleteHoursParams With {
            .FirstHourUtc = startDateLocal.ToUniversalTime,
            .LastHourUtc = endDateLocal.ToUniversalTime,
            .Reason = DeleteHoursReasonEnum.Remove
        }

        ' No import-style reporting is requested, so output comes only from the progress tracker.
        Dim removeLogResult = Await _PlayoutLog.DeleteHoursAsync(removeLogParams, MyriadLog.ImportLogReportingEnum.None, Progress)

        _PlayoutLog = Nothing
        Console.WriteLine()

        ' As in the scheduling metrics, CSng turns a True result into -1 and a False result into
        ' 0.
        Dim properties As New Dictionary(Of String, Double) From {{"numberHoursRemoved", (endDateLocal - startDateLocal).TotalHours}, {"result", CSng(removeLogResult)}}

        AppMetrics.TrackEvent("RemoveLog", Nothing, properties)

        Return If(removeLogResult, 0, -1)
    End Function

#End Region

#Region "Remove advert breaks from Log"

    ''' <summary>
    ''' Removes advert items from breaks in the given range through the log and returns 0 or -1 from
    ''' the result's Success flag.
    ''' </summary>
    Friend Async Function RemoveAdvertsFromLogAsync(startDateLocal As DateTime, endDateLocal As DateTime) As Task(Of Integer)
        Dim myriadDatabase = _MyriadDatabase

        Console.WriteLine(PlayoutStringResources.RemovingAdvertsFromBreaksFromValueToValueText, startDateLocal.ToString("g"), endDateLocal.ToString("g"))

        Dim commandLineStationId = -1
        If commandLineStationId < 0 Then
            Dim stationIdArg = GetArgStringSection(Environment.GetCommandLineArgs(), "/StationId")
            If stationIdArg > "" Then
                Console.WriteLine(String.Format(PlayoutStringResources.CheckingCommandLineStationValueExistsEllipsisText, stationIdArg))
                If myriadDatabase.Stations.ContainsKey(CInt(Val(stationIdArg))) Then
                    commandLineStationId = CInt(Val(stationIdArg))
                Else
                    stationIdArg = ""
                End If
            End If
        End If

        Dim stationId = commandLineStationId
        If stationId < 0 Then
            Dim availableStations = ""
            Dim stations = myriadDatabase.ReadStationInfos(StationInfo.StationTypeEnum.Station, True, True)
            If stations IsNot Nothing AndAlso stations.Count > 0 Then
                availableStations = String.Join(", ", stations.Select(Function(d) $"{d.StationId} ('{d.StationName}')"))
                If stations.Count = 1 Then
                    stationId = stations.First.StationId
                End If
            End If

            If stationId < 0 Then
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine()
                Console.WriteLine(PlayoutStringResources.ExitNeedToSpecifyStationToOpenUsingCommandLineStationIdText)
                Console.WriteLine()
                Console.ResetColor()

                If availableStations > "" Then
                    Console.ForegroundColor = ConsoleColor.Yellow
                    Console.WriteLine(PlayoutStringResources.AvailableStationsAreValueText, availableStations)
                    Console.WriteLine()
                    Console.ResetColor()
                End If

                AppMetrics.TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "noStationId"), Nothing)

                BRDebug.ExitMethod("No stations found")
                WaitForAnyKey()

                Return -1
            End If
        End If

        Console.WriteLine(PlayoutStringResources.ConnectingToStationValueEllipsisText, stationId)
        SetPlayoutLog(myriadDatabase.GetSharedPlayoutLog(stationId, _CMDLineSilent))
        ' The captioned tracker's first action is passed to RemoveAdvertsAsync as its progress
        ' target; the silent switch controls its console output.
        Progress = New ProgressClassTracker(PlayoutStringResources.RemovingAdvertsFromLogText)

        ' Same parameter shape as the advert merge: UTC range, the True flag, no extra argument
        ' and the Import reason.
        Dim removeAdvertsParams As New MyriadLog.RemoveAdvertsParams(startDateLocal.ToUniversalTime, endDateLocal.ToUniversalTime, True, Nothing, ScheduleReasonEnum.Import)

        Dim removeAdvertsResult = Await _PlayoutLog.RemoveAdvertsAsync(removeAdvertsParams, Progress.Actions.FirstOrDefault(), _CMDLineSilent)

        _PlayoutLog = Nothing
        Console.WriteLine()

        ' CInt rounds half to even, so 36.5 hours is recorded as 36 and 37.5 as 38.
        Dim properties As New Dictionary(Of String, Double) From {{"numberHoursRemoved", CInt((endDateLocal - startDateLocal).TotalHours)}, {"result", CSng(removeAdvertsResult.Success)}}

        AppMetrics.TrackEvent("RemoveAdvertsFromLog", Nothing, properties)

        Return If(removeAdvertsResult.Success, 0, -1)
    End Function

#End Region

#Region "Export Advert Log as rec file"

    ''' <summary>
    ''' For each day in the range, loads the station's advert log file for that day, keeps only
    ''' recorded-advert items, moves their times onto that day and writes them to an XML file next
    ''' to the source. It returns 0 whenever a station is resolved; load and save failures are only
    ''' printed.
    ''' </summary>
    Friend Async Function ExportAdvertRecAsXmlAsync(startDateLocal As DateTime, endDateLocal As DateTime) As Task(Of Integer)
        Console.WriteLine(PlayoutStringResources.ExportingAdvertRecFromValueToValueText, startDateLocal.ToString("g"), endDateLocal.ToString("g"))

        Dim myriadDatabase = _MyriadDatabase

        Dim commandLineStationId = -1
        If commandLineStationId < 0 Then
            Dim stationIdArg = GetArgStringSection(Environment.GetCommandLineArgs(), "/StationId")
            If stationIdArg > "" Then
                Console.WriteLine(String.Format(PlayoutStringResources.CheckingCommandLineStationValueExistsEllipsisText, stationIdArg))
                If myriadDatabase.Stations.ContainsKey(CInt(Val(stationIdArg))) Then
                    commandLineStationId = CInt(Val(stationIdArg))
                Else
                    stationIdArg = ""
                End If
            End If
        End If

        Dim stationId = commandLineStationId
        If stationId < 0 Then
            Dim availableStations = ""
            Dim stations = myriadDatabase.ReadStationInfos(StationInfo.StationTypeEnum.Station, True, True)
            If stations IsNot Nothing AndAlso stations.Count > 0 Then
                availableStations = String.Join(", ", stations.Select(Function(d) $"{d.StationId} ('{d.StationName}')"))
                If stations.Count = 1 Then
                    stationId = stations.First.StationId
                End If
            End If

            If stationId < 0 Then
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine()
                Console.WriteLine(PlayoutStringResources.ExitNeedToSpecifyStationToOpenUsingCommandLineStationIdText)
                Console.WriteLine()
                Console.ResetColor()

                If availableStations > "" Then
                    Console.ForegroundColor = ConsoleColor.Yellow
                    Console.WriteLine(PlayoutStringResources.AvailableStationsAreValueText, availableStations)
                    Console.WriteLine()
                    Console.ResetColor()
                End If

                AppMetrics.TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "noStationId"), Nothing)

                BRDebug.ExitMethod("No stations found")
                WaitForAnyKey()

                Return -1
            End If
        End If

        Console.WriteLine(PlayoutStringResources.ConnectingToStationValueEllipsisText, stationId)
        Progress = New ProgressClassTracker
        SetPlayoutLog(myriadDatabase.GetSharedPlayoutLog(stationId, _CMDLineSilent))

        Dim relatedFilename As String
        Dim relatedFiles As List(Of String)
        Dim scheduledLogFile As ScheduledLogFile

        Dim currentDateTime = startDateLocal

        ' The cursor keeps its time of day and moves one day at a time. Example: starting at 06:00
        ' on day 1 and ending at 05:00 on day 3 visits day 1 and day 2 only, because 06:00 on day
        ' 3 is past the end.
        Do While currentDateTime <= endDateLocal

            ' Only the first related file name for the day is used; a day with none, or whose file
            ' does not exist, is skipped without a message.
            relatedFiles = _PlayoutLog.StationSettings.AdvertLogs.GetRelatedFilenames(currentDateTime)
            relatedFilename = relatedFiles.FirstOrDefault

            If relatedFilename > "" Then

                If BRGeneral.CheckFileExists(relatedFilename) Then
                    'Read log items
                    scheduledLogFile = New ScheduledLogFile
                    ' The period is loaded as Unknown with -1 passed as the final value; a failed
                    ' load prints the file name and moves on to the next day.
                    If Not Await scheduledLogFile.LoadFileAsync(relatedFilename, currentDateTime, _CMDLineSilent, ScheduledLogFile.LoadPeriodEnum.Unknown, -1.0F) Then
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.WriteLine(PlayoutStringResources.FailedToReadRecLogItemsFromValueEllipsisText, relatedFilename)
                        Console.ResetColor()
                    Else
                        'NB: Amend any metadata
                        Dim logItems As List(Of MyriadDatabaseCore6.LogItem) = (From i In scheduledLogFile.LogItems Where i.ItemType = MyriadCore6.MyriadItemTypes.RecordingAd Select i).ToList
                        Dim exportLogFile = New ScheduledLogFile
                        For Each logItem In logItems
                            With logItem
                                'So that we remove any time elapse in the data
                                .ReferenceDateTimeUtc = currentDateTime.Date.Add(.ReferenceDateTimeUtc.TimeOfDay)
                                ' Played and estimated start times are set to that same adjusted
                                ' reference time.
                                .PlayedDateTime = .ReferenceDateTimeUtc
                                .EstimatedStartDateTimeUtc = .ReferenceDateTimeUtc
                                ' This must read ReferenceLength before it is set to Nothing two
                                ' lines below; the actual length then copies the played length.
                                .PlayedLength = .ReferenceLength
                                .ActualLength = .PlayedLength
                                .ReferenceLength = Nothing
                                ' The media link is dropped, so the exported items carry only the
                                ' log data.
                                .MediaItem = Nothing
                            End With

                            ' Items are moved into a new, empty file object that holds only the
                            ' filtered items.
                            exportLogFile.LogItems.Add(logItem)
                        Next

                        ' The .xml suffix is appended to the full source name, so "break.rec"
                        ' becomes "break.rec.xml" in the same folder.
                        Dim outputFilename = relatedFilename & ".xml"

                        ' The Prime and Xml save types are combined as flags in a single save
                        ' call.
                        If exportLogFile.SaveLogItemsToFile(outputFilename, currentDateTime, False, ScheduledLogFile.SaveLogFileTypeEnum.Prime Or ScheduledLogFile.SaveLogFileTypeEnum.Xml, _CMDLineSilent) Then
                            Console.ForegroundColor = ConsoleColor.Green
                            Console.WriteLine(PlayoutStringResources.WrittenRecLogItemsToValueEllipsisText, outputFilename)
                        Else
                            Console.ForegroundColor = ConsoleColor.Red
                            Console.WriteLine(PlayoutStringResources.FailedToWriteRecLogItemsToValueEllipsisText, outputFilename)
                        End If

                        Console.ResetColor()
                    End If

                    scheduledLogFile = Nothing
                End If

            End If

            ' See the worked example at the loop head: the time of day is kept, so the final day
            ' is visited only if its cursor time is not after the end.
            currentDateTime = currentDateTime.AddDays(1)
        Loop

        _PlayoutLog = Nothing

        Return 0
    End Function

#End Region

#Region "Schedule Log"

    ''' <summary>
    ''' Runs the automatic scheduler for the station over the range, using a named preset from
    ''' /PresetName when that can be applied, otherwise the default preset. It returns 0 or -1 from
    ''' the scheduling result.
    ''' </summary>
    Friend Async Function ScheduleLogAsync(startDateLocal As DateTime, endDateLocal As DateTime) As Task(Of Integer)
        Dim myriadDatabase = _MyriadDatabase

        Console.WriteLine(PlayoutStringResources.SchedulingFromValueToValueText, startDateLocal.ToString("g"), endDateLocal.ToString("g"))

        Dim commandLineStationId = -1
        If commandLineStationId < 0 Then
            Dim stationIdArg = GetArgStringSection(Environment.GetCommandLineArgs(), "/StationId")
            If stationIdArg > "" Then
                Console.WriteLine(String.Format(PlayoutStringResources.CheckingCommandLineStationValueExistsEllipsisText, stationIdArg))
                If myriadDatabase.Stations.ContainsKey(CInt(Val(stationIdArg))) Then
                    commandLineStationId = CInt(Val(stationIdArg))
                Else
                    stationIdArg = ""
                End If
            End If
        End If

        Dim stationId = commandLineStationId
        If stationId < 0 Then
            Dim availableStations = ""
            ' Unlike the other commands, the silent switch is passed as the third argument when
            ' reading the station list.
            Dim stations = myriadDatabase.ReadStationInfos(StationInfo.StationTypeEnum.Station, True, _CMDLineSilent)
            If stations IsNot Nothing AndAlso stations.Count > 0 Then
                availableStations = String.Join(", ", stations.Select(Function(d) $"{d.StationId} ('{d.StationName}')"))
                If stations.Count = 1 Then
                    stationId = stations.First.StationId
                End If
            End If

            If stationId < 0 Then
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine()
                Console.WriteLine(PlayoutStringResources.ExitNeedToSpecifyStationToOpenUsingCommandLineStationIdText)
                Console.WriteLine()
                Console.ResetColor()

                If availableStations > "" Then
                    Console.ForegroundColor = ConsoleColor.Yellow
                    Console.WriteLine(PlayoutStringResources.AvailableStationsAreValueText, availableStations)
                    Console.WriteLine()
                    Console.ResetColor()
                End If

                AppMetrics.TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "noStationId"), Nothing)

                BRDebug.ExitMethod("No stations found")
                WaitForAnyKey()

                Return -1
            End If
        End If

        Console.WriteLine(PlayoutStringResources.ConnectingToStationValueEllipsisText, stationId)
        Progress = New ProgressClassTracker

        ' The scheduler opens its own playout log, so this command takes its log from the
        ' scheduler rather than from GetSharedPlayoutLog.
        Dim autoScheduler = New AutoSchedule(_MyriadDatabase, stationId, Nothing)
        ' The callback handler and the params share the same Progress tracker, so scheduler
        ' callbacks and direct progress updates report to one place.
        Dim appCallback = New AppCallbackHandler With {.Progress = Progress}
        Dim autoScheduleParams = New AutoSchedule.AutoScheduleParams(Nothing, startDateLocal.ToUniversalTime, endDateLocal.ToUniversalTime, ScheduleReasonEnum.Import, Nothing, Nothing) With {
            .AppCallback = appCallback,
            .SilentMode = _CMDLineSilent,
            .Progress = Progress
        }

        ' Subscribes to the station topic and hooks up hour-change forwarding for the scheduler's
        ' log before any scheduling begins.
        SetPlayoutLog(autoScheduler.PlayoutLog)

        Dim presetName = GetArgStringSection(Environment.GetCommandLineArgs(), "/PresetName")
        Dim preSetProvided = False

        ' A named preset is tried first; if none was given or it could not be applied, the default
        ' preset is tried next.
        If presetName > "" Then
            preSetProvided = Await autoScheduler.SetParamsFromSchedulePresetAsync(autoScheduleParams, presetName, False)
        End If

        If Not preSetProvided Then
            preSetProvided = Await autoScheduler.SetParamsFromDefaultSchedulePresetAsync(autoScheduleParams, False)
        End If

        ' The params may have been filled by a preset above; only the scheduling result decides
        ' the return code.
        Dim autoScheduleResult = Await autoScheduler.AutoScheduleAsync(autoScheduleParams, Nothing)

        Dim result = autoScheduleResult.SchedulingResult

        _PlayoutLog = Nothing
        Console.WriteLine()

        ' The hour count is rounded with CInt, and CSng stores True as -1.
        Dim properties As New Dictionary(Of String, Double) From {
         {"numberHoursToImport", CInt((endDateLocal - startDateLocal).TotalHours)},
         {"result", CSng(result)}
        }

        AppMetrics.TrackEvent("LogsScheduled", Nothing, properties)

        Return If(result, 0, -1)
    End Function

#End Region

#Region "ImportLog"

    ''' <summary>
    ''' Imports main logs, advert logs or both for the range, chosen by /mode, optionally
    ''' overwriting existing breaks. It returns -1 only when no station is found or a requested
    ''' single log type has no enabled import path; otherwise it returns 0 whatever the import
    ''' results were.
    ''' </summary>
    Friend Async Function ImportLogAsync(startDateLocal As DateTime, endDateLocal As DateTime) As Task(Of Integer)
        ' Case-insensitive substring test on the whole command line, as with the other switches;
        ' the result is used by both the main and the advert import.
        Dim overwriteFoundBreaks = (Environment.CommandLine.IndexOf("/overwrite", StringComparison.InvariantCultureIgnoreCase) >= 0)

        Dim myriadDatabase = _MyriadDatabase

        Console.WriteLine(PlayoutStringResources.ImportingFromValueToValueText, startDateLocal.ToString("g"), endDateLocal.ToString("g"))

        ' Mode text is matched by substrings and the flags are OR-ed together. For example,
        ' "main,ads" gives MainLogs Or AdvertLogs, which equals All (3). With no /mode at all,
        ' both types are imported. Text that matches none of the substrings leaves Unknown (0), so
        ' neither import runs and the command returns 0.
        Dim mode = ImportLogsModeFlags.Unknown
        Dim modeFromCommandLine = GetArgStringSection(Environment.GetCommandLineArgs(), "/mode")
        If modeFromCommandLine > "" Then
            If modeFromCommandLine.IndexOf("main", StringComparison.InvariantCultureIgnoreCase) >= 0 Then mode = mode Or ImportLogsModeFlags.MainLogs
            If modeFromCommandLine.IndexOf("music", StringComparison.InvariantCultureIgnoreCase) >= 0 Then mode = mode Or ImportLogsModeFlags.MainLogs

            If modeFromCommandLine.IndexOf("advert", StringComparison.InvariantCultureIgnoreCase) >= 0 Then mode = mode Or ImportLogsModeFlags.AdvertLogs
            If modeFromCommandLine.IndexOf("ads", StringComparison.InvariantCultureIgnoreCase) >= 0 Then mode = mode Or ImportLogsModeFlags.AdvertLogs

            If modeFromCommandLine.IndexOf("all", StringComparison.InvariantCultureIgnoreCase) >= 0 Then mode = mode Or ImportLogsModeFlags.All
        Else
            mode = ImportLogsModeFlags.All
        End If

        Dim commandLineStationId = -1
        If commandLineStationId < 0 Then
            Dim stationIdArg = GetArgStringSection(Environment.GetCommandLineArgs(), "/StationId")
            If stationIdArg > "" Then
                Console.WriteLine(String.Format(PlayoutStringResources.CheckingCommandLineStationValueExistsEllipsisText, stationIdArg))
                If myriadDatabase.Stations.ContainsKey(CInt(Val(stationIdArg))) Then
                    commandLineStationId = CInt(Val(stationIdArg))
                Else
                    stationIdArg = ""
                End If
            End If
        End If

        Dim stationId = commandLineStationId
        If stationId < 0 Then
            Dim availableStations = ""
            Dim stations = myriadDatabase.ReadStationInfos(StationInfo.StationTypeEnum.Station, True, True)
            If stations IsNot Nothing AndAlso stations.Count > 0 Then
                availableStations = String.Join(", ", stations.Select(Function(d) $"{d.StationId} ('{d.StationName}')"))
                If stations.Count = 1 Then
                    stationId = stations.First.StationId
                End If
            End If

            If stationId < 0 Then
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine()
                Console.WriteLine(PlayoutStringResources.ExitNeedToSpecifyStationToOpenUsingCommandLineStationIdText)
                Console.WriteLine()
                Console.ResetColor()

                If availableStations > "" Then
                    Console.ForegroundColor = ConsoleColor.Yellow
                    Console.WriteLine(PlayoutStringResources.AvailableStationsAreValueText, availableStations)
                    Console.WriteLine()
                    Console.ResetColor()
                End If

                AppMetrics.TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "noStationId"), Nothing)

                BRDebug.ExitMethod("No stations found")
                WaitForAnyKey()

                Return -1
            End If
        End If

        Console.WriteLine(PlayoutStringResources.ConnectingToStationValueEllipsisText, stationId)
        Progress = New ProgressClassTracker
        SetPlayoutLog(myriadDatabase.GetSharedPlayoutLog(stationId, _CMDLineSilent))

        ' Main log import runs only when its flag is set in the mode.
        If (mode And ImportLogsModeFlags.MainLogs) <> 0 Then
            If Not _PlayoutLog.StationSettings.MainLogs.IsImportEnabled Or Not _PlayoutLog.StationSettings.MainLogs.HasFilePath Then
                ' When only main logs were requested and they cannot be imported, the command
                ' stops with -1 and closes the database; when advert logs were also requested, it
                ' prints a notice and carries on.
                If mode = ImportLogsModeFlags.MainLogs Then
                    'No enabled import paths
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine()
                    Console.WriteLine(PlayoutStringResources.ExitNoFileLocationsSetupForMainLogImportInDatabaseSettingsText)
                    Console.WriteLine()
                    Console.ResetColor()
                    AppMetrics.TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "noMainLogImportFilename"), Nothing)
                    ' The database is closed only on this early-exit path, and on the matching
                    ' advert path below.
                    myriadDatabase.CloseDatabase()
                    _PlayoutLog = Nothing

                    BRDebug.ExitMethod("no import filename")
                    WaitForAnyKey()
                    Return -1
                Else
                    Console.WriteLine(PlayoutStringResources.MainLogDisabledNoFileLocationsSetupForMainLogImportInDatabaseSettingsText)
                End If
            Else
                Console.WriteLine()
                Console.WriteLine(PlayoutStringResources.ImportingMainLogEllipsisText)
                ' The UTC range, the overwrite switch, the Import reason and the shared progress
                ' tracker are passed to the log's import.
                Dim importLogParams = New MyriadLog.ImportLogParams
                With importLogParams
                    .StartDateUtc = startDateLocal.ToUniversalTime
                    .EndDateUtc = endDateLocal.ToUniversalTime
                    .OverwriteExisting = overwriteFoundBreaks
                    .Reporting = MyriadLog.ImportLogReportingEnum.None
                    .Progress = _Progress
                    .Reason = ScheduleReasonEnum.Import
                End With

                Dim importResult = Await _PlayoutLog.ImportLogAsync(importLogParams)
                Console.WriteLine()
                Dim properties As New Dictionary(Of String, Double)
                properties.Add("numberHoursToImport", CInt((endDateLocal - startDateLocal).TotalHours))
                properties.Add("overWriteExisting", CSng(overwriteFoundBreaks))
                ' IsSuccess turns the import result into a Boolean, which CSng stores as -1 for
                ' success and 0 for failure.
                properties.Add("result", CSng(IsSuccess(importResult)))

                AppMetrics.TrackEvent("MainLogsImported", Nothing, properties)
            End If
        End If

        ' The advert block runs after the main block, so with mode All the main import has
        ' finished before the advert merge starts.
        If (mode And ImportLogsModeFlags.AdvertLogs) <> 0 Then
            If Not _PlayoutLog.StationSettings.AdvertLogs.IsImportEnabled Or Not _PlayoutLog.StationSettings.AdvertLogs.HasFilePath Then
                ' Same rule as for main logs: exit with -1 only when advert logs were the sole
                ' request, and otherwise print a notice and continue.
                If mode = ImportLogsModeFlags.AdvertLogs Then
                    'No enabled import paths
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine()
                    Console.WriteLine(PlayoutStringResources.ExitNoFileLocationsSetupForAdvertLogImportInDatabaseSettingsText)
                    Console.WriteLine()
                    Console.ResetColor()
                    AppMetrics.TrackEvent("Exit", GetPropertiesFromPairsArray("reason", "noAdLogImportFilename"), Nothing)
                    myriadDatabase.CloseDatabase()
                    _PlayoutLog = Nothing

                    BRDebug.ExitMethod("no import filename")
                    WaitForAnyKey()
                    Return -1
                Else
                    Console.WriteLine(PlayoutStringResources.AdvertLogDisabledNoFileLocationsSetupForAdvertLogImportInDatabaseSettingsText)
                End If
            Else
                Console.WriteLine()
                Console.WriteLine(PlayoutStringResources.ImportingAdvertLogEllipsisText)
                ' Same merge call as in advert scheduling, but here existing breaks are
                ' overwritten only when /overwrite was given.
                Dim advertImportParams = New MyriadLog.MergeAdvertLogsParams(startDateLocal.ToUniversalTime, endDateLocal.ToUniversalTime, True, Nothing, ScheduleReasonEnum.Import) With {.OverWriteExistingBreaks = overwriteFoundBreaks}
                Dim advertImportResult = Await _PlayoutLog.MergeAdvertLogAsync(advertImportParams, MyriadLog.ImportLogReportingEnum.None, _Progress)
                Console.WriteLine()

                Dim properties As New Dictionary(Of String, Double)
                properties.Add("numberHoursToImport", CInt((endDateLocal - startDateLocal).TotalHours))
                properties.Add("result", CSng(advertImportResult.Success))
                ' Break and advert counts from the merge result are recorded next to the success
                ' flag.
                properties.Add("totalBreaksFound", advertImportResult.TotalBreaksFound)
                properties.Add("totalAdvertsMerged", advertImportResult.TotalAdvertsMerged)

                AppMetrics.TrackEvent("AdLogsImported", Nothing, properties)
            End If
        End If

        _PlayoutLog = Nothing
        ' Reaching this point always returns 0, even if an import or merge above reported failure;
        ' those outcomes appear only in the metrics.
        Return 0
    End Function

#End Region

#Region "Nested - Enums"

    ''' <summary>
    ''' Bit flags, so main and advert modes combine with Or and are tested with And; All is the
    ''' value 3.
    ''' </summary>
    <Flags>
    Friend Enum ImportLogsModeFlags
        Unknown = 0
        MainLogs = 1
        AdvertLogs = 2
        All = MainLogs Or AdvertLogs
    End Enum

#End Region

End Module

End Namespace
