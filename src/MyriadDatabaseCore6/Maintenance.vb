Namespace MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        Public Function CheckAndRunHousekeepingAsync(force As Boolean, stations As List(Of StationInfo)) As Task(Of Boolean)
            Throw New NotImplementedException()
        End Function

        Public Function RunDatabaseMaintenanceAsync(minimumPages As Integer?, rebuildPercentage As Integer?, reorganisePercentage As Integer?) As Task(Of StringResult)
            Throw New NotImplementedException()
        End Function

        Public Function CheckAndSetMasterKeyAsync() As Task(Of BooleanResult)
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
