Namespace MyriadDatabaseCore6.My.Resources

    ''' <summary>
    ''' Console texts of the database library, each written from its name.
    ''' </summary>
    Public NotInheritable Class DatabaseResources
        ''' <summary>
        ''' Being Public Const, each text is copied at compile time into whatever code uses it, so a
        ''' changed text reaches another assembly only when that assembly is rebuilt; {0}, {1} and
        ''' {2} are composite-format slots, filled in order.
        ''' </summary>
        Public Const CheckingCommandLineDatabaseExistsEllipsisText As String = "Checking command line database {0} exists..."
        Public Const CheckingDatabaseMasterKeyText As String = "Checking the database master key"
        Public Const ClosingDatabaseValueText As String = "Closing database {0}"
        Public Const CommandLineColon0Text As String = "Command line: {0}"
        Public Const ConnectingToDatabaseValueEllipsisText As String = "Connecting to database {0}..."
        ''' <summary>
        ''' The remote database's response goes last, after the colon.
        ''' </summary>
        Public Const CouldNotReadListStationsFromRemoteDatabaseFailedWithResponse0Text As String = "Could not read the list of stations from the remote database, failed with response: {0}"
        Public Const DatabaseMasterKeyIsPresentText As String = "The database master key is present"
        Public Const DeletingMediaIdValueText As String = "Deleting media id {0}"
        ''' <summary>
        ''' Has no placeholder; it names both command-line options in the text itself.
        ''' </summary>
        Public Const ExitCannotSpecifyForceUploadAndForceDownloadAtSameTimeText As String = "Exit: cannot specify ForceUpload and ForceDownload at the same time"
        Public Const ExitConnectionNumber0DoesNotExistInDatabaseText As String = "Exit: connection number {0} does not exist in the database"
        ''' <summary>
        ''' One {0} stands before each of the two example command lines, so a single argument fills
        ''' both places; each doubled quote is one quote mark in the text.
        ''' </summary>
        Public Const ExitMustSpecifyEitherFilenameOrAnExportPathWithExampleText As String = "Exit: must specify either a filename or an export path, e.g.{0}  /action=ExportLog /filename=""C:\Work\logfile.xml"" /startdate=2019-03-01 /enddate=2019-03-31{0}  /action=ExportMediaFile /ExternalReference=ABC123 /exportPath=""C:\Work\MediaFiles"""
        Public Const ExitMustSpecifyPathAndEitherAMediaIdRangeOrAnItemTypeUsingColonText As String = "Exit: must specify a path and either a media id range or an item type using:"
        Public Const ExitMustSpecifyStartAndEndDateOnTheCommandLineWithExampleText As String = "Exit: must specify a start and end date on the command line, e.g. /startdate=2019-03-01 /enddate=2019-03-31"
        Public Const ExitSpecifiedConnection0DisabledInDatabaseSettingsText As String = "Exit: the specified connection {0} is disabled in the database settings"
        Public Const ExportingItemsCreatedSinceValueWasLastCheckedText As String = "Exporting items created since {0} was last checked"
        ''' <summary>
        ''' Takes three arguments in order: what goes before "items", then the category, then the
        ''' station.
        ''' </summary>
        Public Const ExportingItemsFromCategoryValueInStationValueOnlyText As String = "Exporting {0} items from category {1} in station {2} only"
        Public Const ExportingItemsModifiedSinceValueWasLastCheckedText As String = "Exporting items modified since {0} was last checked"
        ''' <summary>
        ''' This and the next are lower-case phrases with no full stop, the form that ReportError is
        ''' handed elsewhere ("reading the log"), not whole messages.
        ''' </summary>
        Public Const LoadingTheDirectoryDatabaseProfileSettingsErrorText As String = "loading the directory database profile settings"
        Public Const LookingForInfoToImportFromAutoTrackText As String = "looking for info to import from AutoTrack"
        ''' <summary>
        ''' Each of the housekeeping and maintenance result texts takes the result as its only
        ''' argument.
        ''' </summary>
        Public Const MyriadDatabaseHousekeepingResultValueText As String = "Playout database housekeeping result: {0}"
        Public Const MyriadDatabaseMaintenanceResultValueText As String = "Playout database maintenance result: {0}"
        Public Const MyriadDatabaseMaintenanceText As String = "Playout database maintenance"
        Public Const PressYToHaveThisSettingTurnedOnForYouText As String = "Press Y to have this setting turned on for you"
        Public Const ReadingLogItemsEllipsisText As String = "Reading log items..."
        Public Const SecurityDatabaseHousekeepingResultValueText As String = "Security database housekeeping result: {0}"
        Public Const SecurityDatabaseMaintenanceResultValueText As String = "Security database maintenance result: {0}"
        Public Const SettingsUpdatedText As String = "Settings updated"
        ''' <summary>
        ''' A lower-case fragment meant to sit inside another sentence, not a message of its own.
        ''' </summary>
        Public Const StationIdText As String = "station id"
        ''' <summary>
        ''' This and the next differ only in the word "the"; both take the station id first and the
        ''' database second.
        ''' </summary>
        Public Const StationWithIDValueNotFoundInDatabaseText As String = "Station with ID {0} not found in database {1}"
        Public Const StationWithTheIDValueNotFoundInDatabaseText As String = "Station with the ID {0} not found in database {1}"
        ''' <summary>
        ''' Has no placeholder, so it is written as it stands.
        ''' </summary>
        Public Const UserAccountNoPermissionToSynchroniseDataDoesNotHaveReadPermissionText As String = "The user account has no permission to synchronise data: it does not have read permission"
    End Class

End Namespace
