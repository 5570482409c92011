Namespace MyriadCore6.My.Resources

    ''' <summary>
    ''' Item type texts, each written from its name.
    ''' </summary>
    Public NotInheritable Class ItemTypeResources
        Public Const SchedulingAdvertsText As String = "Scheduling adverts"
    End Class

End Namespace
