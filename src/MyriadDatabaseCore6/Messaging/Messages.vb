Namespace MyriadDatabaseCore6.Messaging

    ''' <summary>
    ''' Tells the station's other applications that hours of its log changed.
    ''' </summary>
    Public Class LogHoursChangedMessage
        Public Property LogHoursChangedEventArgs As ILog.LogHoursChangedEventArgs
    End Class

    ''' <summary>
    ''' Tells the station's other applications that an item of its log changed.
    ''' </summary>
    Public Class LogItemChangedMessage
        Public Property e As ILog.LogItemChangedEventArgs
    End Class

End Namespace
