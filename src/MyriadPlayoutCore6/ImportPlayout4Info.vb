Imports GaldeLio.MyriadDatabaseCore6

Namespace MyriadPlayoutCore6

    ''' <summary>
    ''' Copies media information from an older database's Songs and Links onto media items.
    ''' </summary>
    Public Class ImportPlayout4Info

        Public Class ImportParams
            Public Property ImportTitle As Boolean
            Public Property ImportArtists As Boolean
            Public Property ImportDescription As Boolean
            Public Property ImportDisplayAs As Boolean
            Public Property ImportAlbum As Boolean
            Public Property ImportItemType As Boolean
            Public Property ImportCategory As Boolean
            Public Property ImportType As Boolean
            Public Property ImportEra As Boolean
            Public Property ImportGender As Boolean
            Public Property ImportCharacteristics As Boolean
            Public Property ImportCRTitle As Boolean
            Public Property ImportCRISRC As Boolean
            Public Property ImportCRLicense As Boolean
            Public Property ImportCRLyricist As Boolean
            Public Property ImportCRComposer As Boolean
            Public Property ImportCRPerformer As Boolean
            Public Property ImportCRPromoter As Boolean
            Public Property ImportCRPublisher As Boolean
            Public Property ImportCRRecordLabel As Boolean
            Public Property ImportCRRecordingNumber As Boolean
            Public Property ImportCRCustom1 As Boolean
            Public Property ImportCRCustom2 As Boolean
            Public Property ImportCRCustom3 As Boolean
            Public Property ImportIsSweeper As Boolean
            Public Property ImportYear As Boolean
            Public Property ImportRunDates As Boolean
            Public Property ImportHourRestrictions As Boolean
        End Class

        Public ReadOnly Property MediaIds As List(Of Integer)
        Public ReadOnly Property Database As MyriadDatabase
        Public ReadOnly Property AttributesStationId As Integer
        Public ReadOnly Property SilentMode As Boolean
        Public Property Progress As ProgressClass
        Public Property Params As New ImportParams

        Public Sub New(mediaIds As List(Of Integer), database As MyriadDatabase, attributesStationId As Integer, silentMode As Boolean)
            Me.MediaIds = mediaIds
            Me.Database = database
            Me.AttributesStationId = attributesStationId
            Me.SilentMode = silentMode
        End Sub

        Public Function RunImportAsync(source As DatabaseDescription) As Task(Of Integer)
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
