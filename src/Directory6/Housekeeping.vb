Namespace Directory6

    Partial Public Class DirectoryDatabase

        Public Function RunHouseKeepingAsync() As Task(Of BooleanResult)
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
