Imports System.Data.SqlClient

Namespace MyriadDatabaseCore6

    Partial Public Class StationSettings
        Public Property Housekeeping As New HousekeepingSettings

        ''' <summary>
        ''' How many days of a station's log hours and history housekeeping keeps; 0 keeps them
        ''' for ever. The settings row of station 0 gives the days of the database's own history.
        ''' </summary>
        Public Class HousekeepingSettings
            Public Property LogDaysToKeep As Integer = 90
            Public Property HistoryDaysToKeep As Integer = 365
        End Class
    End Class

    Partial Public Class MyriadDatabase

        Private Const MasterKeyName As String = "##MS_DatabaseMasterKey##"

        ''' <summary>
        ''' Deletes the stations' log hours and history older than their settings keep, and the
        ''' database's own history, every time (the program always forces it). Returns whether it
        ''' ran for every station without a failure.
        ''' </summary>
        Public Async Function CheckAndRunHousekeepingAsync(force As Boolean, stations As List(Of StationInfo)) As Task(Of Boolean)
            Dim ran As Boolean = True
            Try
                For Each station As StationInfo In stations
                    ' A station that isn't there (e.g. a wrong /StationId) fails the run, not the others.
                    Dim log As MyriadLog = If(station Is Nothing, Nothing, GetSharedPlayoutLog(station.StationId, True))
                    If log Is Nothing Then
                        ran = False
                        Continue For
                    End If
                    Dim keep As StationSettings.HousekeepingSettings = log.StationSettings.Housekeeping
                    If keep.LogDaysToKeep > 0 Then
                        Dim cutoff As Date = Date.UtcNow.AddDays(-keep.LogDaysToKeep)
                        Dim lastHour As Date = MyriadLog.GetHour(cutoff).AddHours(-1)
                        Dim oldest As Object
                        Using connection As SqlConnection = OpenConnection()
                            oldest = Await ScalarAsync(connection, "SELECT MIN(ItemSequence) FROM LogItems WHERE StationId = @station", "@station", station.StationId)
                        End Using
                        ' Only a log that holds older hours is touched, so listeners hear of real deletions alone.
                        If oldest IsNot Nothing AndAlso CLng(oldest) <= MyriadLog.GetSequenceWithLastIndex(lastHour) Then
                            Dim params As New MyriadLog.DeleteHoursParams With {.FirstHourUtc = MyriadLog.GetHourFromSequence(CLng(oldest)), .LastHourUtc = lastHour}
                            ran = ran And Await log.DeleteHoursAsync(params, MyriadLog.ImportLogReportingEnum.None, Nothing)
                        End If
                    End If
                    Await DeleteHistoryAsync(station.StationId, keep.HistoryDaysToKeep)
                Next
                Await DeleteHistoryAsync(-1, StationSettings.Read(Me, 0).Housekeeping.HistoryDaysToKeep)
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is Newtonsoft.Json.JsonException
                ReportError("housekeeping the playout database", ex, True)
                Return False
            End Try
            Return ran
        End Function

        Private Async Function DeleteHistoryAsync(stationId As Integer, daysToKeep As Integer) As Task
            If daysToKeep <= 0 Then Return
            Using connection As SqlConnection = OpenConnection()
                Await ExecuteAsync(connection, "DELETE FROM History WHERE StationId = @station AND EventDateUtc < @cutoff", "@station", stationId, "@cutoff", Date.UtcNow.AddDays(-daysToKeep))
            End Using
        End Function

        ''' <summary>
        ''' Rebuilds or reorganises the database's fragmented indexes (see
        ''' DbCoreShared.RunDatabaseMaintenanceOnConnectionAsync).
        ''' </summary>
        Public Async Function RunDatabaseMaintenanceAsync(minimumPages As Integer?, rebuildPercentage As Integer?, reorganisePercentage As Integer?) As Task(Of StringResult)
            Using connection As SqlConnection = OpenConnection()
                Return Await DbCoreShared.RunDatabaseMaintenanceOnConnectionAsync(connection, minimumPages, rebuildPercentage, reorganisePercentage)
            End Using
        End Function

        ''' <summary>
        ''' Creates the database master key (which protects the database's certificates and keys)
        ''' when the database has none. True when the key is there afterwards.
        ''' </summary>
        Public Async Function CheckAndSetMasterKeyAsync() As Task(Of BooleanResult)
            Try
                Using connection As SqlConnection = OpenConnection()
                    If CInt(Await ScalarAsync(connection, "SELECT COUNT(*) FROM sys.symmetric_keys WHERE name = @name", "@name", MasterKeyName)) = 0 Then
                        ' T-SQL takes this password as a literal only, never as a parameter; it is
                        ' made here of 'Mk#' and hex digits, so nothing else reaches the SQL.
                        ' The server keeps a copy of the key under its service master key, so the
                        ' password needn't be kept.
                        Await ExecuteAsync(connection, $"CREATE MASTER KEY ENCRYPTION BY PASSWORD = 'Mk#{Guid.NewGuid:N}'")
                        BRDebug.Append($"created the master key of {DatabaseName}")
                    End If
                End Using
                Return New BooleanResult(True)
            Catch ex As SqlException
                Return New BooleanResult(ReportError("checking the database master key", ex, True), ex)
            End Try
        End Function

    End Class

    Partial Public NotInheritable Class DbCoreShared

        Public Const DefaultMinimumPages As Integer = 1000
        Public Const DefaultRebuildPercentage As Integer = 30
        Public Const DefaultReorganisePercentage As Integer = 5

        ''' <summary>
        ''' For each index of the connection's database with at least minimumPages pages: rebuilds
        ''' it when its fragmentation is at least rebuildPercentage, else reorganises it when at
        ''' least reorganisePercentage (defaults where Nothing). The result tells what was done.
        ''' </summary>
        Public Shared Async Function RunDatabaseMaintenanceOnConnectionAsync(connection As SqlConnection, minimumPages As Integer?, rebuildPercentage As Integer?, reorganisePercentage As Integer?) As Task(Of StringResult)
            Dim minPages As Integer = If(minimumPages, DefaultMinimumPages)
            Dim rebuild As Integer = If(rebuildPercentage, DefaultRebuildPercentage)
            Dim reorganise As Integer = If(reorganisePercentage, DefaultReorganisePercentage)
            Try
                ' LIMITED (the NULL mode) reads the leaf level alone: enough for page counts and
                ' logical fragmentation. Heaps (index 0) can't be rebuilt this way.
                Dim indexes = Await ReadAsync(connection, "SELECT t.name, i.name, s.page_count, s.avg_fragmentation_in_percent FROM sys.dm_db_index_physical_stats(DB_ID(), NULL, NULL, NULL, NULL) s " &
                                              "JOIN sys.indexes i ON i.object_id = s.object_id AND i.index_id = s.index_id JOIN sys.tables t ON t.object_id = s.object_id " &
                                              "WHERE s.index_id > 0 AND s.alloc_unit_type_desc = @inRow AND s.page_count >= @minPages ORDER BY t.name, i.name",
                                              Function(r) (Table:=r.GetString(0), Index:=r.GetString(1), Pages:=Convert.ToInt64(r(2)), Fragmentation:=Convert.ToDouble(r(3))),
                                              "@inRow", "IN_ROW_DATA", "@minPages", minPages)
                Dim done As New List(Of String)
                For Each index In indexes
                    Dim action As String = If(index.Fragmentation >= rebuild, "REBUILD", If(index.Fragmentation >= reorganise, "REORGANIZE", ""))
                    If action = "" Then Continue For
                    ' Names can't be parameters; these come from the server's own catalogue.
                    Await ExecuteAsync(connection, $"ALTER INDEX [{index.Index.Replace("]", "]]")}] ON [{index.Table.Replace("]", "]]")}] {action}")
                    done.Add($"{index.Table}.{index.Index} {If(action = "REBUILD", "rebuilt", "reorganised")} ({index.Pages} pages, {index.Fragmentation:0.#}% fragmented)")
                Next
                Return New StringResult($"Indexes of {minPages}+ pages: {indexes.Count} checked, {done.Count} maintained" & If(done.Any, ": " & String.Join("; ", done), ""))
            Catch ex As SqlException
                Return New StringResult With {.FailMessage = ReportError($"maintaining the database {connection.Database}", ex, True), .Exception = ex}
            End Try
        End Function

    End Class

End Namespace
