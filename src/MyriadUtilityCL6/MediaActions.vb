' Runs the utility's media commands against the open Myriad database: it imports, deletes and
' exports single media items, exports a range in batches, imports orphaned files, builds preview
' files, and copies item details from an AutoTrack database. Every method works inside
' Program._MyriadDatabase, writes coloured results to the console, and reports a named event
' through Program.AppMetrics. The single-item and batch methods create a fresh
' ProgressClassTracker in Progress before handing it to the library call.
' ExportMediaOrTransportFilesAsync calls ExportMediaFileAsync once per item, and a nonzero return
' from that call ends the batch. The batch export and the AutoTrack import keep a "last run" time
' in a database setting, so a later run can pick up only newer items.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Media.Previews
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports System.IO

Namespace MyriadUtilityCL6
''' <summary>
''' Most methods return 0 when they finish or stop on a soft error, and -1 after a hard stop that
''' has printed a reason, tracked an "Exit" event and called ExitMethod and WaitForAnyKey.
''' </summary>
Public Module MediaActions


    ''' <returns>0 when the import has run, -1 on 'fatal' failure</returns>
    Friend Async Function ImportMediaFileAsync(sourceFileName As String, mediaId As Integer) As Task(Of Integer)

        With Program._MyriadDatabase
            BRDebug.Append($"filename='{sourceFileName}', mediaId={mediaId}", DebugMode.Verbose, DebugIndent.None)

            ' Nothing is read from or deleted in the database until the file is known to exist, so
            ' a wrong path leaves the target slot untouched.
            If CheckFileExists(sourceFileName) = False Then
                Console.WriteLine()
                Console.WriteLine(String.Format(Localisation.My.Resources.GeneralResources.FileValueCouldNotBeFoundText, sourceFileName))
                Console.WriteLine()
                Program.AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray({"reason", "fileNotFound"}), Nothing)
                ExitMethod("File not found")
                WaitForAnyKey()
                Return -1
            End If

            ' A status object that comes back means the slot is occupied, so it must be cleared
            ' before the import writes into the same media ID.
            Dim existingItemData = Await .Media.ReadItemStatusAsync(mediaId, _CMDLineSilent)

            If existingItemData IsNot Nothing Then
                Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DeletingExistingMediaItemValueInMediaIdValueEllipsisText, existingItemData.ItemTitle, mediaId.ToString))
                ' If the old item cannot be removed, the import is abandoned rather than written
                ' over it, and the user is told to delete it by hand.
                If Await .Media.DeleteItemAsync(mediaId, Nothing, _CMDLineSilent) = False Then
                    BRDebug.Append($"couldn't delete existing  {mediaId}", DebugMode.Verbose, DebugIndent.None)
                    Console.WriteLine()
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ExitNeedToManuallyDeleteExistingMediaItemInValueText, mediaId.ToString))
                    Console.ResetColor()
                    Console.WriteLine()
                    Program.AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray({"reason", "failedToDeleteExisting"}), Nothing)
                    ' The database is closed only on this failure path. The other exits in this
                    ' method leave it open.
                    .CloseDatabase()
                    ExitMethod("failed to delete existing item")
                    WaitForAnyKey()
                    Return -1
                End If
            End If

            Console.WriteLine()
            ' A new tracker is created for each import, so the progress shown covers only this
            ' file. It is then handed to the import parameters through _Progress.
            Progress = New ProgressClassTracker()
            Progress.AddAction(String.Format(Localisation.My.Resources.GeneralResources.ImportingFileValueIntoValueText, sourceFileName, mediaId.ToString))
            Dim result As MyriadMedia.ImportMediaFileResult
            ' The choice of import depends only on the extension, compared without regard to case.
            ' For example, "Show.ZIP" goes to the transport-file import, and "Show.mp3" or a name
            ' with no extension goes to the plain media import.
            If Path.GetExtension(sourceFileName).Equals(".zip", StringComparison.InvariantCultureIgnoreCase) Then
                Dim params As New MyriadDatabaseCore6.MyriadMedia.ImportTransportFileParams()
                params.Progress = _Progress
                result = Await .Media.ImportTransportFileAsync(mediaId, sourceFileName, params, _CMDLineSilent)
            Else
                Dim params As New MyriadDatabaseCore6.MyriadMedia.ImportMediaFileParams()
                params.Progress = _Progress
                result = Await .Media.ImportMediaFileAsync(mediaId, sourceFileName, params, _CMDLineSilent)
            End If

            ' Green or red is chosen from result.Success, but the printed text comes from the
            ' result's own ToString.
            If result.Success = True Then
                Console.ForegroundColor = ConsoleColor.Green
            Else
                Console.ForegroundColor = ConsoleColor.Red
            End If
            Console.WriteLine()
            Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ResultColonValueText, result.ToString))
            Console.ResetColor()
            Dim properties As New Dictionary(Of String, String) From {{"fileType", Path.GetExtension(sourceFileName)}}
            ' In VB, CDbl(True) is -1 and CDbl(False) is 0, so a successful import is recorded
            ' with the metric value -1.
            Dim metricValues As New Dictionary(Of String, Double) From {{"result", CDbl(result.Success)}}
            Program.AppMetrics.TrackEvent("MediaFileImported", properties, metricValues)
        End With
        ' The success or failure of the import does not change this value.
        Return 0
    End Function


    ''' <summary>
    ''' Deletes one media item and returns the library's Boolean result unchanged. Nothing is asked
    ''' or checked first; the delete call receives the new progress tracker and the silent flag.
    ''' </summary>
    Friend Async Function DeleteMediaItemAsync(mediaId As Integer) As Task(Of Boolean)

        Dim result As Boolean
        With Program._MyriadDatabase
            BRDebug.Append($"mediaId={mediaId}", DebugMode.Verbose, DebugIndent.None)

            ' The tracker is passed to DeleteItemAsync here. ImportMediaFileAsync passes Nothing
            ' when it deletes.
            Progress = New ProgressClassTracker()
            Progress.AddAction(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.DeletingMediaIdValueText, mediaId.ToString))
            result = Await .Media.DeleteItemAsync(mediaId, _Progress, _CMDLineSilent)

            If result = True Then
                Console.ForegroundColor = ConsoleColor.Green
            Else
                Console.ForegroundColor = ConsoleColor.Red
            End If
            Console.WriteLine()
            ' The Boolean is turned into the localized success or failed text. Unlike the import,
            ' there is no result object to print.
            Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ResultColonValueText, If(result, Localisation.My.Resources.GeneralResources.SuccessText, Localisation.My.Resources.GeneralResources.FailedExclText)))
            Console.ResetColor()
            ' As in the import, CDbl maps True to -1 and False to 0 for the metric.
            Dim metricValues As New Dictionary(Of String, Double) From {{"result", CDbl(result)}}
            Program.AppMetrics.TrackEvent("MediaFileDeleted", Nothing, metricValues)
        End With

        Return result
    End Function

    ''' <summary>
    ''' Writes one media item to destFileName and is also the per-item worker for the batch export.
    ''' It returns 0 when mediaItem is Nothing, and also after any export attempt whether or not it
    ''' succeeded. It returns -1 only when an existing destination file cannot be deleted. The batch
    ''' loop stops on that -1.
    ''' </summary>
    Friend Async Function ExportMediaFileAsync(destFileName As String, mediaItem As MediaItem) As Task(Of Integer)

        ' A missing item is only written to the debug log and still returns 0, so a batch export
        ' skips it and carries on.
        If mediaItem Is Nothing Then
            BRDebug.Append("Media item could not be read", DebugMode.Verbose, DebugIndent.None)
            Return 0
        End If

        Dim result As Boolean
        With Program._MyriadDatabase
            BRDebug.Append($"filename='{destFileName}', mediaId={mediaItem.MediaId}", DebugMode.Verbose, DebugIndent.None)

            ' Any file already at the destination is removed first, so the export always writes a
            ' new file rather than adding to an old one.
            If CheckFileExists(destFileName) = True Then
                Try
                    DFSDelete(destFileName)
                Catch ex As Exception
                    Dim errorText As String = ReportError("deleting the existing file", ex, True)
                    Console.WriteLine()
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ExitColonValueText, errorText))
                    Console.ForegroundColor = ConsoleColor.Gray
                    Console.WriteLine()
                    Program.AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray({"reason", "existingFileDeleteFail"}), Nothing)
                    ExitMethod("couldn't delete file")
                    WaitForAnyKey()
                    Return -1
                End Try
            End If

            Console.WriteLine()
            Progress = New ProgressClassTracker()
            Progress.AddAction(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ExportingMediaItemValueToFileValueText, mediaItem.ToString, destFileName))
            ' As with import, a ".zip" destination in any letter case selects the transport-file
            ' export, and every other extension selects a plain media-file export.
            If Path.GetExtension(destFileName).Equals(".zip", StringComparison.InvariantCultureIgnoreCase) Then
                Dim params As New MyriadDatabaseCore6.MyriadMedia.ExportTransportFileParams()
                params.Progress = _Progress
                result = Await .Media.ExportTransportFileAsync(mediaItem.MediaId, destFileName, params, _CMDLineSilent)

            Else
                ' An AudioFormat is set only when a conversion is needed. If the item has no
                ' MediaLocation, or the destination extension maps to the same format type as the
                ' stored file, the format is left unset on the parameters.
                Dim params As New MyriadDatabaseCore6.MyriadMedia.ExportFileParams()
                With params
                    .Progress = _Progress
                    ' For example, exporting an item whose stored file maps to a different format
                    ' type than a ".mp3" destination gives an AudioFormat of type Mp3. Two ".mp3"
                    ' names map to the same type, so no format is set.
                    If Not (String.IsNullOrWhiteSpace(mediaItem.MediaLocation) OrElse
                        GetAudioFormatTypeFromFileExtension(destFileName) = GetAudioFormatTypeFromFileExtension(mediaItem.MediaLocation)) Then
                        .AudioFormat = New AudioFormat With {
                            .FormatType = GetAudioFormatTypeFromFileExtension(destFileName)}
                        ' Only MP3 and MP2 (320) and AAC+ (256) get an explicit bit rate. Any
                        ' other target type keeps whatever bit rate a new AudioFormat starts with.
                        Select Case .AudioFormat.FormatType
                            Case AudioFormat.FormatTypeEnum.Mp3, AudioFormat.FormatTypeEnum.Mp2
                                .AudioFormat.BitRate = 320
                            Case AudioFormat.FormatTypeEnum.Aacp
                                .AudioFormat.BitRate = 256
                        End Select
                    End If
                End With
                ' This media-file export is called synchronously, while the transport branch above
                ' is awaited.
                result = .Media.ExportMediaFile(mediaItem.MediaId, destFileName, params, _CMDLineSilent)
            End If

            If result = True Then
                Console.ForegroundColor = ConsoleColor.Green
            Else
                Console.ForegroundColor = ConsoleColor.Red
            End If
            Console.WriteLine()
            Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ResultColonValueText, If(result, Localisation.My.Resources.GeneralResources.SuccessText, Localisation.My.Resources.GeneralResources.FailedExclText)))
            Console.ResetColor()
            Dim metricValues As New Dictionary(Of String, Double) From {{"result", CDbl(result)}}
            Dim properties As New Dictionary(Of String, String) From {{"fileType", Path.GetExtension(destFileName)}}
            Program.AppMetrics.TrackEvent("MediaFileExported", properties, metricValues)
        End With

        ' A failed export still returns 0, so it does not stop a batch. Only the earlier delete
        ' failure returns -1.
        Return 0
    End Function

    ''' <summary>
    ''' Exports a group of Media or Transport files. To export a single file, startMediaId and EndMediaId should be the same.
    ''' </summary>
    ''' <param name="startMediaId"></param>
    ''' <param name="endMediaId"></param>
    ''' <param name="exportPath"></param>
    ''' <param name="exportAsTransportFiles">If true, exports as .ZIP Transport files. Otherwise, exports as mp3/m4a Media files.</param>
    ''' <returns>0 on success or when there is nothing to export, otherwise the failing export's result (-1 on failure).</returns>
    ''' <remarks>Media/Transport file titles are generated by the MediaItem.GetExportFileTitle and may include .mp3/.zip file extension. </remarks>
    Friend Async Function ExportMediaOrTransportFilesAsync(startMediaId As Integer, endMediaId As Integer, exportPath As String, exportAsTransportFiles As Boolean) As Task(Of Integer)

        ' Exports each matching item in the given ID range to exportPath, as ".zip" transport
        ' files or as media files. The items are chosen by the command-line options /StationId,
        ' /ItemType, /Category, /FilenameFormat and one pair of date options. With a "group"
        ' option, the start time of this run is stored in a database setting, so the next run with
        ' the same group exports only items changed or added after it.
        With Program._MyriadDatabase
            ' Val gives 0 for a missing or non-numeric argument, and Max turns a negative one into
            ' 0. So only a positive value asks for a station filter.
            Dim stationId As Integer = Max(Val(GetArgStringSection(Environment.GetCommandLineArgs, "/StationId")), 0)
            If stationId > 0 Then
                ' From here on, stationId holds the station attributes ID that was looked up, not
                ' the number typed on the command line. That value is what the category filter
                ' below uses.
                Dim stationAttributesId As Integer = Program._MyriadDatabase.GetStationAttributesId(stationId)
                If stationAttributesId < 0 Then
                    Dim s As String
                    Console.WriteLine()
                    Console.ForegroundColor = ConsoleColor.Red
                    s = String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.StationWithIDValueNotFoundInDatabaseText, stationId, Program._MyriadDatabase.DatabaseName)
                    Console.WriteLine(s)
                    Console.ResetColor()
                    Console.WriteLine()
                    Program.AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray({"reason", s}), Nothing)
                    ExitMethod(s)
                    WaitForAnyKey()
                    Return -1
                End If
                stationId = stationAttributesId
            End If

            ' The start time is taken before searching. Items edited while the export runs
            ' therefore fall after the stored time and are picked up by the next run instead of
            ' being missed.
            Dim exportStartTimeUTC As Date = Date.UtcNow
            Dim checkLastRun As Boolean = True
            Dim lastModifiedAfterGroup As String = GetArgStringSection(Environment.GetCommandLineArgs, "/lastModifiedAfterGroup")
            Dim lastModifiedAfter As String = GetArgStringSection(Environment.GetCommandLineArgs, "/lastModifiedAfter")
            Dim createdAfterGroup As String = GetArgStringSection(Environment.GetCommandLineArgs, "/createdAfterGroup")
            Dim createdAfter As String = GetArgStringSection(Environment.GetCommandLineArgs, "/createdAfter")

            ' Each option counts as given only if it has non-blank text. This calls Trim on the
            ' returned strings, so it needs GetArgStringSection to return a string even for an
            ' absent option.
            Dim lastModifiedAfterGroupSpecified As Boolean = lastModifiedAfterGroup.Trim.Length <> 0
            Dim lastModifiedAfterSpecified As Boolean = lastModifiedAfter.Trim.Length <> 0
            Dim createdAfterGroupSpecified As Boolean = createdAfterGroup.Trim.Length <> 0
            Dim createdAfterSpecified As Boolean = createdAfter.Trim.Length <> 0

            ' The plain and group forms of each option are treated as one choice. The code below
            ' uses the last-modified form whenever it is given, and the created form otherwise.
            Dim lastModifiedAfterOptionSpecified As Boolean = lastModifiedAfterSpecified OrElse lastModifiedAfterGroupSpecified
            Dim createdAfterOptionSpecified As Boolean = createdAfterSpecified OrElse createdAfterGroupSpecified

            ' The two filters would both write to lastModifiedAfterUTC, so asking for both is a
            ' hard stop with -1.
            If lastModifiedAfterOptionSpecified = True AndAlso createdAfterOptionSpecified = True Then
                Console.WriteLine()
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CannotSpecifyBothLastModifiedAfterAndCreatedAfterOptionsText)
                Console.ResetColor()
                Console.WriteLine()
                Program.AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray({"reason", "/lastModifiedAfter* and /createdAfter* both specified"}), Nothing)
                ExitMethod("/lastModifiedAfter* and /createdAfter* both specified")
                WaitForAnyKey()
                Return -1
            End If

            Dim lastRunVarName As String = Nothing
            Dim filteredMediaItems As MyriadDatabaseCore6.Media.IMedia.SearchMediaResults
            Dim itemType As String = GetArgStringSection(Environment.GetCommandLineArgs, "/ItemType")
            Dim filenameFormat As String = GetArgStringSection(Environment.GetCommandLineArgs, "/FilenameFormat")
            ' Val truncates to an Integer here, and a missing /Category gives 0, which means no
            ' category filter.
            Dim categoryId As Integer = Val(GetArgStringSection(Environment.GetCommandLineArgs, "/Category"))
            Dim lastModifiedAfterUTC As Date

            ' A group option takes priority over a plain date. The date comes from the stored
            ' setting, and any /lastModifiedAfter or /createdAfter text is then ignored.
            If lastModifiedAfterGroupSpecified OrElse createdAfterGroupSpecified Then
                'get the date in the database var
                Console.ResetColor()
                If exportAsTransportFiles = True Then
                    If lastModifiedAfterOptionSpecified Then
                        ' The setting name holds the export kind, the filter kind and the group
                        ' name with spaces turned into hyphens. For example, the transport export
                        ' with /lastModifiedAfterGroup=Night Show uses
                        ' "AutoExportTransportFile.LastModifiedAfter.Night-Show". A media-file
                        ' export with the same group name therefore has its own separate time.
                        lastRunVarName = $"AutoExportTransportFile.LastModifiedAfter.{lastModifiedAfterGroup.Replace(" ", "-")}"
                    Else
                        lastRunVarName = $"AutoExportTransportFile.CreatedAfter.{createdAfterGroup.Replace(" ", "-")}"
                    End If
                Else
                    If lastModifiedAfterOptionSpecified Then
                        lastRunVarName = $"AutoExportMediaFile.LastModifiedAfter.{lastModifiedAfterGroup.Replace(" ", "-")}"
                    Else
                        lastRunVarName = $"AutoExportMediaFile.CreatedAfter.{createdAfterGroup.Replace(" ", "-")}"
                    End If
                End If
                If lastModifiedAfterOptionSpecified Then
                    Console.WriteLine(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ExportingItemsModifiedSinceValueWasLastCheckedText, lastModifiedAfterGroup))
                Else
                    Console.WriteLine(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ExportingItemsCreatedSinceValueWasLastCheckedText, createdAfterGroup))
                End If
                ' The setting defaults to an empty value, so a group that has never been seen
                ' reads as not a date.
                Dim lastRunDate As String = Program._MyriadDatabase.DatabaseSettings(lastRunVarName, "")
                ' On first use nothing is exported. checkLastRun is turned off, but lastRunVarName
                ' stays set, so the current start time is still saved at the end as the baseline
                ' for the next run.
                If IsDate(lastRunDate) = False Then
                    checkLastRun = False
                    Console.ForegroundColor = ConsoleColor.Yellow
                    If lastModifiedAfterOptionSpecified Then
                        Console.WriteLine(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FirstTimeThisGroupHasBeenUsedNothingWillBeExportedThisTimeItemsModifiedAfterNowWillBeExportedNextTimeText)
                    Else
                        Console.WriteLine(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FirstTimeThisGroupHasBeenUsedNothingWillBeExportedThisTimeNewItemsAddedAfterNowWillBeExportedNextText)
                    End If
                Else
                    ' The stored value was written with the round-trip "o" format and is turned
                    ' back into UTC. A value that IsDate accepts but TryParse rejects also turns
                    ' off the export for this run.
                    If Date.TryParse(lastRunDate, lastModifiedAfterUTC) Then
                        lastModifiedAfterUTC = lastModifiedAfterUTC.ToUniversalTime
                        If lastModifiedAfterOptionSpecified Then
                            Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ExportingAnyItemsModifiedSinceValueText, lastModifiedAfterUTC.ToLocalTime.ToString("g")))
                        Else
                            Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ExportingAnyItemsCreatedSinceValueText, lastModifiedAfterUTC.ToLocalTime.ToString("g")))
                        End If
                    Else
                        checkLastRun = False
                    End If
                End If
            Else
                ' Without a group, the plain date (if any) is parsed and turned into UTC. When
                ' neither option is given, lastModifiedAfterUTC keeps the default Date value, and
                ' no date filter is added below.
                If lastModifiedAfter > "" Then
                    lastModifiedAfterUTC = ParseDate(lastModifiedAfter).ToUniversalTime
                ElseIf createdAfter > "" Then
                    lastModifiedAfterUTC = ParseDate(createdAfter).ToUniversalTime
                End If
            End If

            If checkLastRun = True Then
                ' The search is limited to the start and end media IDs passed in. It also uses
                ' advanced mode and skips date and hour restrictions, so items are not dropped
                ' because of their scheduling settings.
                Dim newParameters As New SearchMediaParams With {.AdvancedMode = True,
                    .BypassDateHourRestrictions = True,
                    .OverrideFirstMediaId = startMediaId,
                    .OverrideLastMediaId = endMediaId}
                ' A date filter is added only when a date was actually found. The default Date
                ' value skips this block.
                If lastModifiedAfterUTC > Date.MinValue Then
                    If lastModifiedAfterOptionSpecified = True Then
                        newParameters.EditedDateStart = lastModifiedAfterUTC
                        ' The upper limit is set a month after the current time, which makes the
                        ' range open-ended in practice: everything from the start date up to now
                        ' is included.
                        newParameters.EditedDateEnd = Now.AddMonths(1).ToUniversalTime
                        newParameters.EditedDateType = SearchMediaParams.DateSearchTypeEnum.Range
                        newParameters.UseEditedDate = True
                    Else
                        newParameters.AddedDateStart = lastModifiedAfterUTC
                        newParameters.AddedDateEnd = Now.AddMonths(1).ToUniversalTime
                        newParameters.AddedDateType = SearchMediaParams.DateSearchTypeEnum.Range
                        newParameters.UseAddedDate = True
                    End If
                End If

                ' An item type is optional. When it is given, it must parse, ignoring case, as a
                ' MediaItemTypes name.
                If itemType > "" Then
                    Dim itemTypeEnum As MediaItemTypes
                    If System.Enum.TryParse(itemType, True, itemTypeEnum) = False Then
                        Dim s As String = $"itemType '{itemType}' is invalid"
                        BRDebug.Append(s, DebugMode.Verbose, DebugIndent.None)
                        Console.WriteLine()
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.WriteLine(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MustEnterValidItemTypeWithExamplesText)
                        Console.ResetColor()
                        Console.WriteLine()
                        ' A bad item type returns 0 before the search, before the metrics and
                        ' before the last-run setting is saved. So for a group, the previous time
                        ' stays in place.
                        Return 0
                    End If
                    newParameters.UseItemType = True
                    newParameters.ItemType = itemTypeEnum
                    ' The category filter is applied only inside the item-type branch. A /Category
                    ' without /ItemType has no effect.
                    If categoryId > 0 Then
                        If stationId > 0 Then
                            newParameters.AttributesStationId = stationId
                        End If
                        newParameters.AdditionalInfo = MediaItemAdditionalInfoEnum.ItemAttributes
                        ' The category is added as a required attribute under the looked-up
                        ' stationId, which is 0 when no station was given. AdditionalInfo asks for
                        ' item attributes with the search.
                        newParameters.RequiredAttributes.Add(New ItemAttribute(stationId, AttributeTypeInfo.AttributesTypeEnum.Category, Nothing, categoryId))
                        Console.WriteLine(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ExportingItemsFromCategoryValueInStationValueOnlyText, EnumFunctions.EnumDescription(itemTypeEnum), categoryId, stationId))
                    Else
                        Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ExportingValueOnlyText, EnumFunctions.EnumDescription(itemTypeEnum)))
                    End If
                End If

                'run the media filter, then for each item either export as media file or transport file
                filteredMediaItems = Await Program._MyriadDatabase.Media.SearchMediaAsync(newParameters)

                ' The ?. check covers both a null result and a result with no list, so "nothing to
                ' export" is printed for either, and the metrics below still report 0 items.
                If filteredMediaItems?.Items Is Nothing OrElse filteredMediaItems.Items.Count = 0 Then
                    Console.ResetColor()
                    Console.WriteLine(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoMatchingItemsFoundNothingToExportText)
                Else
                    ' The items are exported one after another in the order the search returned
                    ' them. Each call may delete and rewrite a file with the same name.
                    For Each item In filteredMediaItems.Items
                        If exportAsTransportFiles = True Then
                            ' A /FilenameFormat title is used only for items whose content exists.
                            ' Otherwise, or when the title comes back blank, the name falls back
                            ' to the title made from the media ID.
                            Dim baseFilename As String = Nothing
                            If Not String.IsNullOrWhiteSpace(filenameFormat) Then
                                If item IsNot Nothing AndAlso item.ContentExists = ContentExistsEnum.Yes Then
                                    baseFilename = Path.Combine(exportPath, Program._MyriadDatabase.DatabaseSettings.Media.GetExportFiletitle(item, filenameFormat))
                                End If
                            End If
                            If String.IsNullOrWhiteSpace(baseFilename) Then
                                baseFilename = Path.Combine(exportPath, MyriadMedia.GetMediaItemFileTitle(item.MediaId))
                            End If
                            ' ".zip" is always added, because ExportMediaFileAsync picks the
                            ' transport export from that extension.
                            baseFilename &= ".zip"
                            Dim existingFileDeleteResult = Await ExportMediaFileAsync(baseFilename, item)
                            ' Only a -1 (the destination could not be deleted) stops the batch.
                            ' Returning here also skips the metrics and leaves the group's
                            ' last-run time unchanged, so the same items are tried again next
                            ' time.
                            If existingFileDeleteResult <> 0 Then Return existingFileDeleteResult
                        Else
                            'export each item as a media file
                            If item IsNot Nothing AndAlso item.ContentExists = ContentExistsEnum.Yes Then
                                ' Media-file export skips items without content. The name comes
                                ' from GetExportFiletitle even when /FilenameFormat is blank, with
                                ' no ID-based fallback.
                                Dim existingFiletitle As String = Path.Combine(exportPath, Program._MyriadDatabase.DatabaseSettings.Media.GetExportFiletitle(item, filenameFormat))
                                ' The stored file's extension is reused. So the target format
                                ' matches the source, and ExportMediaFileAsync sets no conversion
                                ' format.
                                Dim extension As String = Path.GetExtension(item.MediaLocation)
                                Dim baseFilename As String = existingFiletitle & extension
                                Dim existingFileDeleteResult = Await ExportMediaFileAsync(baseFilename, item)
                                If existingFileDeleteResult <> 0 Then Return existingFileDeleteResult
                            End If
                        End If
                    Next
                End If

                ' numberItems counts the items the search matched, not the files that were
                ' written.
                Dim properties As New Dictionary(Of String, String) From {{"startMediaId", ToInvariantString(startMediaId)},
                    {"endMediaId", ToInvariantString(endMediaId)},
                    {"numberItems", ToInvariantString(If(filteredMediaItems?.Items?.Count, 0))}}

                If exportAsTransportFiles = True Then
                    Program.AppMetrics.TrackEvent("ExportTransportFiles", properties, Nothing)
                Else
                    Program.AppMetrics.TrackEvent("ExportMediaFiles", properties, Nothing)
                End If
            End If


            ' The start time is saved in round-trip form whenever a group was used. This includes
            ' the first-use case, where nothing was searched.
            If lastRunVarName > "" Then Program._MyriadDatabase.DatabaseSettings(lastRunVarName, "") = exportStartTimeUTC.ToString("o")
        End With

        ' Reached on normal completion and also when the search found nothing.
        Return 0
    End Function

    ''' <summary>
    ''' Loops (only) through the specified range of media IDs and finds those with files
    ''' but with no corresponding *Media rows. 
    ''' Imports each such file into the database without writing to the media file.
    ''' </summary>
    ''' <returns></returns>
    Friend Async Function ImportOrphanedMediaItemsAsync(startMediaId As Integer, endMediaId As Integer) As Task(Of Integer)
        ' Walks every media ID from startMediaId to endMediaId. It skips IDs returned by
        ' ReadIdsInUse and IDs with no media file in the primary audio format, and imports the
        ' rest without writing into the file. The count of successful imports goes only to the
        ' metrics event.
        With Program._MyriadDatabase
            ' Filtering this list does the work: any ID it contains is treated as already present
            ' and is never imported again.
            Dim mediaFileList As List(Of Integer) = Program._MyriadDatabase.Media.ReadIdsInUse(startMediaId, endMediaId, False, Nothing, Nothing, _CMDLineSilent)
            ' An empty list (or none) only prints a message. The loop still runs over the whole range.
            If mediaFileList Is Nothing OrElse mediaFileList.Count = 0 Then
                Console.ResetColor()
                Console.WriteLine(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoMediawallFoundText)
            End If
            Dim numberImported As Integer = 0
            Progress = New ProgressClassTracker(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ImportingOrphanedMediaItemsText)
            ' Every ID in the range is visited one by one, so a wide range costs one lookup and
            ' file check per ID, even where nothing is found.
            For mediaId As Integer = startMediaId To endMediaId
                ' List.Contains is a linear scan, so each check costs time in proportion to the
                ' number of IDs in use.
                If mediaFileList IsNot Nothing AndAlso mediaFileList.Contains(mediaId) Then
                    Continue For
                End If
                ' Only the file path for the database's primary audio format is tried. A file
                ' stored in another format is not found, and its ID is skipped.
                Dim mediaFilePath As String = .Media.GetItemFilename(mediaId, .DatabaseSettings.Media.PrimaryAudioFormat.FormatType)
                If String.IsNullOrEmpty(mediaFilePath) OrElse CheckFileExists(mediaFilePath) = False Then
                    'no media file
                    Continue For
                End If
                ' Once the tracker holds more than 1000 actions, it is replaced with a new one, so
                ' a long run does not build up an endless list of progress lines.
                If Progress.Actions.Count > 1000 Then
                    Progress = New ProgressClassTracker(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ImportingOrphanedMediaItemsText)
                End If
                Progress.AddAction(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ImportOrphanedMediaItemValueText, ToInvariantString(mediaId)))
                Dim params As New MyriadDatabaseCore6.MyriadMedia.ImportMediaFileParams()
                params.Progress = Progress
                With params
                    ' This flag is set so the file on disk is only read into the database, as the
                    ' summary says, and not written back to.
                    .InhibitWriteToMediaFile = True
                End With
                ' The silent flag is passed as False here, not as _CMDLineSilent like the other
                ' imports, and a failed import is simply not counted.
                Dim importResults As MyriadMedia.ImportMediaFileResult = Await Program._MyriadDatabase.Media.ImportMediaFileAsync(mediaId, mediaFilePath, params, False)
                If importResults.Success = True Then
                    numberImported += 1
                End If
            Next mediaId
            Dim properties As New Dictionary(Of String, String) From {{"startMediaId", ToInvariantString(startMediaId)}, {"endMediaId", ToInvariantString(endMediaId)}, {"numberItemsImported", ToInvariantString(numberImported)}}
            Program.AppMetrics.TrackEvent("ImportOrphanedMediaItems", properties, Nothing)
        End With
        ' Always returns 0, whatever the number of imports.
        Return 0
    End Function

    Friend Async Function CreateMediaItemPreviewsAsync(startMediaId As Integer, endMediaId As Integer) As Task(Of Integer)

        ' Builds or checks preview files for the media ID range through BulkPreviewCreator, then
        ' prints how many were already up to date and how many were created. It always returns 0.
        With Program._MyriadDatabase
            ' The tracker gets two progress items: one the creator updates for the file in hand,
            ' and one for the whole run. Both must be added before the creator starts so they show
            ' on the console.
            Progress = New ProgressClassTracker(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CheckingCreatingMediaItemPreviewFilesText)
            Dim progressItem As New ProgressItem
            Progress.AddAction(progressItem)
            Dim progressItemOverall As New ProgressItem
            Progress.AddAction(progressItemOverall)
            Dim prepManager As New BulkPreviewCreator With {
                .CurrentProgress = progressItem,
                .OverallProgress = progressItemOverall
            }
            ' The counts printed below are read from filesResult.Result with no check of the
            ' ObjectResult itself.
            Dim filesResult As ObjectResult(Of BulkPreviewCreator.CreatePreviewFilesResult) = Await prepManager.CreatePreviewFilesAsync(Program._MyriadDatabase, New BulkPreviewCreator.CreatePreviewFilesParams With {.StartId = startMediaId, .EndId = endMediaId})

            Dim properties As New Dictionary(Of String, String) From {{"startMediaId", ToInvariantString(startMediaId)},
                    {"endMediaId", ToInvariantString(endMediaId)},
                    {"numberPreviewsCreated", ToInvariantString(filesResult.Result.FilesCreated)}}
            Console.ResetColor()
            Console.WriteLine()
            Console.WriteLine()
            Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.PreviewsUpToDateValueText, filesResult.Result.FilesUpToDate))
            Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.PreviewsCreatedValueText, filesResult.Result.FilesCreated))
            Console.WriteLine()
            Program.AppMetrics.TrackEvent("CreateMediaItemPreviews", properties, Nothing)
        End With
        Return 0
    End Function

    ''' <returns>0 on success, -1 on failure.</returns>
    Friend Async Function ImportMediaInfoFromAutoTrackAsync() As Task(Of Integer)


        ' Copies chosen item details from an AutoTrack database into matching media items. The
        ' details come from /ImportInformation, and the items are chosen by /ItemType, an optional
        ' ID range and optional date or group options. The HDReference values from the Songs or
        ' Links table give the media IDs. ImportPlayout4Info then performs the update, and a
        ' group's last-run time is stored like the batch export's.
        With Program._MyriadDatabase

            Dim importFlags As ImportFromAutoTrackParamsFlags
            Dim startMediaId As Integer
            Dim endMediaId As Integer

            ' Enum.TryParse accepts a comma-separated list for this Flags enum. For example,
            ' "/ImportInformation=Titling,Album" parses to 1 Or 4096 = 4097. An empty or unknown
            ' value fails to parse, and "Unknown" parses to 0, so all three cases stop with -1.
            If [Enum].TryParse(GetArgStringSection(Environment.GetCommandLineArgs, "/ImportInformation"), True, importFlags) = False OrElse importFlags = ImportFromAutoTrackParamsFlags.Unknown Then
                Console.WriteLine()
                Console.ForegroundColor = ConsoleColor.Red
                Dim s As String = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MustSpecifyWhatToImportFromAutoTrackUsingCommandLineOptionsColonText
                Console.WriteLine(s)
                Console.ForegroundColor = ConsoleColor.Yellow
                Console.WriteLine()
                ' Every flag name except Unknown is listed for the user as a valid choice, "All"
                ' included.
                Console.WriteLine(" /ImportInformation=" & String.Join(",", (From e In [Enum].GetValues(GetType(ImportFromAutoTrackParamsFlags)) Select CType(e, ImportFromAutoTrackParamsFlags)).
                    Where(Function(e) e <> ImportFromAutoTrackParamsFlags.Unknown).
                    Select(Function(e) e.ToString).ToList))
                Console.WriteLine()
                Program.AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray({"reason", "No /ImportInformation"}), Nothing)
                ExitMethod(s)
                WaitForAnyKey()
                Return -1
            End If
            ' These come only from the command line. A missing value gives 0, and with 0 as the
            ' start ID the range filter below is skipped.
            startMediaId = Val(GetArgStringSection(Environment.GetCommandLineArgs, "/startMediaId"))
            endMediaId = Val(GetArgStringSection(Environment.GetCommandLineArgs, "/endMediaId"))

            ' As in the batch export, only a positive /StationId is looked up, and it is then
            ' replaced by its station attributes ID before being handed to the importer.
            Dim stationId As Integer = Max(Val(GetArgStringSection(Environment.GetCommandLineArgs, "/StationId")), 0)
            If stationId > 0 Then
                Dim stationAttributesId As Integer = Program._MyriadDatabase.GetStationAttributesId(stationId)
                If stationAttributesId < 0 Then
                    Dim s As String
                    Console.WriteLine()
                    Console.ForegroundColor = ConsoleColor.Red
                    s = String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.StationWithTheIDValueNotFoundInDatabaseText, stationId, Program._MyriadDatabase.DatabaseName)
                    Console.WriteLine(s)
                    Console.ResetColor()
                    Console.WriteLine()
                    Program.AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray({"reason", s}), Nothing)
                    ExitMethod(s)
                    WaitForAnyKey()
                    Return -1
                End If
                stationId = stationAttributesId
            End If

            ' /Database4 names the AutoTrack database to read. A blank name returns 0 after a
            ' message, not -1.
            Dim databaseName As String = GetArgStringSection(Environment.GetCommandLineArgs, "/Database4")
            If String.IsNullOrWhiteSpace(databaseName) Then
                Dim s As String = "no autotrack database name"
                BRDebug.Append(s, DebugMode.Verbose, DebugIndent.None)
                Console.WriteLine()
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MustSpecifyAutoTrackDatabaseWithExampleText)
                Console.ResetColor()
                Console.WriteLine()
                Return 0
            End If

            Dim conn As SqlClient.SqlConnection = Nothing
            Dim autoTrackDbDesc As DatabaseDescription
            Try
                ' The connection comes from the current database's SQL connection settings, and
                ' only the first database description read back is used.
                conn = Program._MyriadDatabase.FileLocations.SqlConnectionSettings.GetDatabaseConnection(databaseName, False)
                autoTrackDbDesc = Databases.ReadDatabaseDescriptions(conn, Nothing, False)?.FirstOrDefault
            Catch ex As Exception
                Dim errorText As String = ReportError(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingTheDatabaseInfoFromValueErrorText, databaseName), ex, _CMDLineSilent)
                Console.WriteLine()
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ExitColonValueText, errorText))
                Console.ResetColor()
                Console.WriteLine()
                If conn IsNot Nothing Then
                    conn.Dispose()
                End If
                Return 0
            End Try
            ' From here on, the Finally block disposes the connection on every exit, including the
            ' early returns.
            Try


                ' Only a database described as an AutoTrack media database is accepted. Anything
                ' else returns 0.
                If autoTrackDbDesc.DatabaseType <> DatabaseDescription.DatabaseTypeEnum.AutoTrackMedia Then
                    Console.WriteLine()
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SpecifiedDatabaseNotAValidAutoTrackDatabaseText)
                    Console.ResetColor()
                    Console.WriteLine()
                    If conn IsNot Nothing Then
                        conn.Dispose()
                    End If
                    Return 0
                End If

                ' The start time is taken before querying AutoTrack, for the same reason as in the
                ' batch export: changes made during the run are picked up next time.
                Dim importStartTimeUTC As Date = Date.UtcNow
                Dim checkLastRun As Boolean = True
                Dim lastModifiedAfterGroup As String = GetArgStringSection(Environment.GetCommandLineArgs, "/lastModifiedAfterGroup")
                Dim lastModifiedAfter As String = GetArgStringSection(Environment.GetCommandLineArgs, "/lastModifiedAfter")
                Dim createdAfterGroup As String = GetArgStringSection(Environment.GetCommandLineArgs, "/createdAfterGroup")
                Dim createdAfter As String = GetArgStringSection(Environment.GetCommandLineArgs, "/createdAfter")

                Dim lastModifiedAfterGroupSpecified As Boolean = lastModifiedAfterGroup.Trim.Length <> 0
                Dim lastModifiedAfterSpecified As Boolean = lastModifiedAfter.Trim.Length <> 0
                Dim createdAfterGroupSpecified As Boolean = createdAfterGroup.Trim.Length <> 0
                Dim createdAfterSpecified As Boolean = createdAfter.Trim.Length <> 0

                Dim lastModifiedAfterOptionSpecified As Boolean = lastModifiedAfterSpecified OrElse lastModifiedAfterGroupSpecified
                Dim createdAfterOptionSpecified As Boolean = createdAfterSpecified OrElse createdAfterGroupSpecified

                ' As in the batch export, a last-modified filter and a created filter cannot be
                ' combined, and asking for both returns -1.
                If lastModifiedAfterOptionSpecified = True AndAlso createdAfterOptionSpecified = True Then
                    Console.WriteLine()
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CannotSpecifyBothLastModifiedAfterAndCreatedAfterOptionsText)
                    Console.ResetColor()
                    Console.WriteLine()
                    Program.AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray({"reason", "/lastModifiedAfter* and /createdAfter* both specified"}), Nothing)
                    ExitMethod("/lastModifiedAfter* and /createdAfter* both specified")
                    WaitForAnyKey()
                    Return -1
                End If

                Dim lastRunDateUTC As Date? = Nothing
                Dim lastRunVarName As String = Nothing
                Dim itemTypeEnum As MediaItemTypes
                Dim itemType As String = GetArgStringSection(Environment.GetCommandLineArgs, "/ItemType")
                ' Unlike the batch export, an item type is required here. A missing or invalid
                ' /ItemType returns 0, because it chooses which table is queried.
                If System.Enum.TryParse(itemType, True, itemTypeEnum) = False Then
                    Dim s As String = $"itemType '{itemType}' is invalid"
                    BRDebug.Append(s, DebugMode.Verbose, DebugIndent.None)
                    Console.WriteLine()
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MustEnterValidItemTypeEgSongLinkText)
                    Console.ResetColor()
                    Console.WriteLine()
                    Return 0
                End If

                ' A group option reads its time from a setting named per filter kind, for example
                ' "ImportMediaInfoFromAT.CreatedAfter.New-Songs" for /createdAfterGroup=New Songs.
                ' Unlike the export setting names, the item type is not part of the name.
                If lastModifiedAfterGroupSpecified OrElse createdAfterGroupSpecified Then
                    'get the date in the database var
                    Console.ResetColor()
                    If lastModifiedAfterOptionSpecified Then
                        lastRunVarName = $"ImportMediaInfoFromAT.LastModifiedAfter.{lastModifiedAfterGroup.Replace(" ", "-")}"
                    Else
                        lastRunVarName = $"ImportMediaInfoFromAT.CreatedAfter.{createdAfterGroup.Replace(" ", "-")}"
                    End If
                    If lastModifiedAfterOptionSpecified Then
                        Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ImportingItemsModifiedSinceValueWasLastCheckedText, lastModifiedAfterGroup))
                    Else
                        Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ImportingItemsCreatedSinceValueWasLastCheckedText, createdAfterGroup))
                    End If
                    ' As in the export, an unreadable or missing stored value means first use:
                    ' nothing is imported, but the start time is still saved at the end.
                    Dim lastRunDate As String = Program._MyriadDatabase.DatabaseSettings(lastRunVarName, "")
                    If IsDate(lastRunDate) = False Then
                        checkLastRun = False
                        Console.ForegroundColor = ConsoleColor.Yellow
                        If lastModifiedAfterOptionSpecified Then
                            Console.WriteLine(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FirstTimeGroupHasBeenUsedNothingWillBeImportedItemsModifiedAfterNowWillBeImportedNextTimeText)
                        Else
                            Console.WriteLine(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FirstTimesGroupHasBeenUsedNothingWillBeImportedAnyNewItemsAddedAfterNowWillBeImportedTheNextTimeText)
                        End If
                    Else
                        Dim tempDateUTC As Date = Date.MinValue
                        ' A stored time that parses as the minimum date is treated like a bad
                        ' value, and checkLastRun is turned off, so nothing is imported.
                        If Date.TryParse(lastRunDate, tempDateUTC) AndAlso tempDateUTC > Date.MinValue Then
                            lastRunDateUTC = tempDateUTC.ToUniversalTime
                            If lastModifiedAfterOptionSpecified Then
                                Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ImportingAnyItemsModifiedSinceValueText, lastRunDateUTC.Value.ToLocalTime.ToString("g")))
                            Else
                                Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ImportingAnyItemsCreatedSinceValueText, lastRunDateUTC.Value.ToLocalTime.ToString("g")))
                            End If
                        Else
                            checkLastRun = False
                        End If
                    End If
                Else
                    ' Without a group, a plain date option is parsed and kept in lastRunDateUTC.
                    ' With no date option at all, the nullable stays Nothing.
                    If lastModifiedAfter > "" Then
                        lastRunDateUTC = ParseDate(lastModifiedAfter).ToUniversalTime
                    ElseIf createdAfter > "" Then
                        lastRunDateUTC = ParseDate(createdAfter).ToUniversalTime
                    End If
                End If

                If checkLastRun = True Then

                    Dim SQL As String
                    ' Songs are read from the Songs table, and every other item type from the
                    ' Links table. Only rows with a non-empty HDReference are taken.
                    If itemTypeEnum = MediaItemTypes.Song Then
                        SQL = "SELECT HDReference from [Songs] WHERE HDReference>'' "
                    Else
                        SQL = "SELECT HDReference from [Links] WHERE  HDReference>'' "
                    End If
                    ' With a nullable Date, the comparison gives Nothing when there is no value,
                    ' which If treats as False. So the date clause is added only for a real date.
                    If lastRunDateUTC > Date.MinValue Then
                        If lastModifiedAfterOptionSpecified = True Then
                            SQL &= " AND LastEditedDate>@lastdateLocal "
                        Else
                            SQL &= " AND OriginallyAddedDate>@lastdateLocal "
                        End If
                    End If
                    Dim numberItemsToCheck As Integer
                    Dim numberItemsUpdated As Integer
                    Dim itemsToImportFrom As New List(Of Integer)
                    ' The connection is shared with the Finally block, so only the command and
                    ' reader are disposed here, not the connection.
                    Using cmd As New SqlClient.SqlCommand(SQL, conn)
                        Dim reader As SqlClient.SqlDataReader
                        ' The parameter is added under the same condition as the clause, and its
                        ' value is turned back into local time before it is sent.
                        If lastRunDateUTC.HasValue Then
                            cmd.Parameters.AddWithValue("@lastdateLocal", lastRunDateUTC.Value.ToLocalTime)
                        End If
                        reader = Await DatabaseMethods.ExecuteReaderRetryAsync(cmd, 5, 250)
                        Using reader
                            While Await reader.ReadAsync
                                ' HDReference is read as text and converted with Val, so a
                                ' non-numeric value gives 0 and is dropped by the test below.
                                Dim hdRef As Double = Val(SafeItem(reader, "HDReference", ""))
                                ' Duplicates are removed with a linear Contains check. For
                                ' example, the rows "12", "12" and "x" give the single ID 12.
                                If hdRef > 0 AndAlso itemsToImportFrom.Contains(hdRef) = False Then
                                    itemsToImportFrom.Add(hdRef)
                                End If
                            End While
                        End Using
                    End Using

                    ' The range filter is applied only for a valid range. With /startMediaId=100
                    ' and no /endMediaId, the end is 0 < 100, so every ID is kept.
                    If startMediaId > 0 AndAlso endMediaId >= startMediaId Then
                        itemsToImportFrom.RemoveAll(Function(i) IsInRange(i, startMediaId, endMediaId) = False)
                    End If
                    numberItemsToCheck = itemsToImportFrom.Count

                    If itemsToImportFrom.Count = 0 Then
                        Console.ResetColor()
                        Console.WriteLine(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoMatchingItemsFoundNothingToImportText)
                    Else
                        ' A multi-line tracker is created only when there is work, and the
                        ' importer reads it through its Progress property.
                        Progress = New ProgressClassTracker(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ImportingInfoFromAutoTrackText, False) With {.MultiLine = True}
                        Progress.AddAction(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ImportingValueInfoFromAutoTrackText, itemTypeEnum))

                        Dim importer As MyriadPlayoutCore6.ImportPlayout4Info
                        ' The importer receives the full ID list, the Myriad database, the
                        ' looked-up stationId and the silent flag. The Params switches below must
                        ' be set before RunImportAsync is called.
                        importer = New ImportPlayout4Info(itemsToImportFrom, Program._MyriadDatabase, stationId, _CMDLineSilent) With {.Progress = Progress}

                        Try
                            ' Each flag is tested with a bitwise And. Titling turns on four
                            ' titling fields together.
                            If (importFlags And ImportFromAutoTrackParamsFlags.Titling) <> 0 Then
                                importer.Params.ImportTitle = True
                                importer.Params.ImportArtists = True
                                importer.Params.ImportDescription = True
                                importer.Params.ImportDisplayAs = True
                            End If
                            If (importFlags And ImportFromAutoTrackParamsFlags.Album) <> 0 Then
                                importer.Params.ImportAlbum = True
                            End If
                            ' Any one of these five flags also turns on ImportItemType. Then each
                            ' flag turns on its own field; for example, Era alone gives
                            ' ImportItemType and ImportEra.
                            If (importFlags And (ImportFromAutoTrackParamsFlags.Category Or ImportFromAutoTrackParamsFlags.Type Or ImportFromAutoTrackParamsFlags.Gender Or ImportFromAutoTrackParamsFlags.Era Or ImportFromAutoTrackParamsFlags.Characteristics)) <> 0 Then
                                importer.Params.ImportItemType = True
                                If (importFlags And ImportFromAutoTrackParamsFlags.Category) <> 0 Then
                                    importer.Params.ImportCategory = True
                                End If
                                If (importFlags And ImportFromAutoTrackParamsFlags.Type) <> 0 Then
                                    importer.Params.ImportType = True
                                End If
                                If (importFlags And ImportFromAutoTrackParamsFlags.Era) <> 0 Then
                                    importer.Params.ImportEra = True
                                End If
                                If (importFlags And ImportFromAutoTrackParamsFlags.Gender) <> 0 Then
                                    importer.Params.ImportGender = True
                                End If
                                ' Characteristics is assigned True or False directly, while the
                                ' fields above are only ever set to True.
                                importer.Params.ImportCharacteristics = (importFlags And ImportFromAutoTrackParamsFlags.Characteristics) <> 0
                            End If
                            If (importFlags And ImportFromAutoTrackParamsFlags.Copyright) <> 0 Then
                                importer.Params.ImportCRTitle = True
                                importer.Params.ImportCRISRC = True
                                importer.Params.ImportCRLicense = True
                                importer.Params.ImportCRLyricist = True
                                importer.Params.ImportCRComposer = True
                                importer.Params.ImportCRPerformer = True
                                importer.Params.ImportCRPromoter = True
                                importer.Params.ImportCRPublisher = True
                                importer.Params.ImportCRRecordLabel = True
                                importer.Params.ImportCRRecordingNumber = True
                                importer.Params.ImportCRCustom1 = True
                                importer.Params.ImportCRCustom2 = True
                                importer.Params.ImportCRCustom3 = True
                            End If
                            ' These four fields are assigned straight from their bits. With All
                            ' (-1), every bit is set, so every field in this method is turned on.
                            importer.Params.ImportIsSweeper = (importFlags And ImportFromAutoTrackParamsFlags.IsSweeper) <> 0
                            importer.Params.ImportYear = (importFlags And ImportFromAutoTrackParamsFlags.Year) <> 0
                            importer.Params.ImportRunDates = (importFlags And ImportFromAutoTrackParamsFlags.RunDates) <> 0
                            importer.Params.ImportHourRestrictions = (importFlags And ImportFromAutoTrackParamsFlags.HourRestrictions) <> 0
                            ' The import reads from AutoTrack using the description checked above
                            ' and returns the number of items it updated.
                            numberItemsUpdated = Await importer.RunImportAsync(autoTrackDbDesc)


                            Console.WriteLine()
                            Console.WriteLine(Localisation.My.Resources.GeneralResources.UpdatedValueItemsText, numberItemsUpdated)
                        Catch ex As Exception
                            Dim errorText As String = ReportError(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ImportingMediaInfoFromAutoTrackText, ex, _CMDLineSilent)
                            Console.WriteLine()
                            Console.ForegroundColor = ConsoleColor.Red
                            Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ExitColonValueText, errorText))
                            Console.ForegroundColor = ConsoleColor.Gray
                            Console.WriteLine()
                            Program.AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray({"reason", "importingInformationFail"}), Nothing)
                            ExitMethod("failed during import")
                            WaitForAnyKey()
                            Return -1
                        End Try
                    End If
                    Dim properties As New Dictionary(Of String, String) From {
                        {"itemType", ToInvariantString(itemTypeEnum)},
                        {"numberItemsToCheck", ToInvariantString(numberItemsToCheck)},
                        {"numberItemsUpdated", ToInvariantString(numberItemsUpdated)}}
                    Program.AppMetrics.TrackEvent("ImportMediaInfoFromAutoTrack", properties, Nothing)
                End If


                ' The start time is saved in round-trip form only after the query and the import
                ' succeed. It is also saved on a group's first use, when checkLastRun was off.
                If lastRunVarName > "" Then Program._MyriadDatabase.DatabaseSettings(lastRunVarName, "") = importStartTimeUTC.ToString("o")
            Catch ex As Exception
                ' Any other exception in the query stage, including a reader failure, stops with
                ' -1 and leaves the stored time unchanged.
                Dim errorText As String = ReportError(MyriadDatabaseCore6.My.Resources.DatabaseResources.LookingForInfoToImportFromAutoTrackText, ex, _CMDLineSilent)
                Console.WriteLine()
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ExitColonValueText, errorText))
                Console.ForegroundColor = ConsoleColor.Gray
                Console.WriteLine()
                Program.AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray({"reason", "queryingInformationFail"}), Nothing)
                ExitMethod("failed during import")
                WaitForAnyKey()
                Return -1
            Finally
                ' The connection is disposed here whatever path leaves the try block, including
                ' the early returns above.
                If conn IsNot Nothing Then
                    conn.Dispose()
                End If
                conn = Nothing
            End Try

        End With

        ' Reached after a normal import, after "nothing to import", and after a group's first use.
        Return 0
    End Function

    ''' <summary>
    ''' Bit values for /ImportInformation, combined with Or and tested with And in
    ''' ImportMediaInfoFromAutoTrackAsync. The values are separate powers of two, so any set of
    ''' names can be combined without overlap.
    ''' </summary>
    <Flags>
    Private Enum ImportFromAutoTrackParamsFlags
        ''' <summary>
        ''' 0 means no flags. It is rejected after parsing, so at least one real flag must be given.
        ''' </summary>
        Unknown = 0
        Titling = 1
        IsSweeper = 8
        Category = 16
        Type = 32
        Gender = 64
        Era = 128
        Characteristics = 256
        Album = 4096
        Copyright = 8192
        HourRestrictions = 16384
        RunDates = 32768
        Year = 65536
        ''' <summary>
        ''' -1 has every bit set, so And with any single flag is nonzero, and "All" turns on every
        ''' import field.
        ''' </summary>
        All = -1
    End Enum

End Module
End Namespace
