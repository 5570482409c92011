Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore6

Namespace Directory6

    Partial Public Class DirectoryDatabase

        ''' <summary>The security database's setting of how many days of events to keep (0: for ever).</summary>
        Public Const EventDaysToKeepSetting As String = "EventDaysToKeep"
        Public Const DefaultEventDaysToKeep As Integer = 90

        ''' <summary>
        ''' Deletes the events older than the security database's EventDaysToKeep setting says to keep.
        ''' </summary>
        Public Async Function RunHouseKeepingAsync() As Task(Of BooleanResult)
            Try
                Using connection As SqlConnection = OpenConnection()
                    Dim days As Integer = CInt(If(Await ScalarAsync(connection, "SELECT Value FROM Settings WHERE Name = @name", "@name", EventDaysToKeepSetting), DefaultEventDaysToKeep))
                    If days > 0 Then Await ExecuteAsync(connection, "DELETE FROM Events WHERE EventDateUtc < @cutoff", "@cutoff", Date.UtcNow.AddDays(-days))
                End Using
                Return New BooleanResult(True)
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidCastException
                Return New BooleanResult(ReportError("housekeeping the security database", ex, True), ex)
            End Try
        End Function

    End Class

End Namespace
