Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore6

Namespace MyriadPlayoutCore6

    ''' <summary>
    ''' Copies media information from an older database's Songs and Links onto media items.
    ''' </summary>
    Public Class ImportPlayout4Info

        ''' <summary>
        ''' Every flag is a Boolean that starts False, so with a default Params an item found in the
        ''' older database is still stamped, written and counted, but none of its fields change.
        ''' </summary>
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

        ''' <summary>
        ''' Its order sets the order of processing and of progress; an id listed twice is read once
        ''' but written and counted twice.
        ''' </summary>
        Public ReadOnly Property MediaIds As List(Of Integer)
        Public ReadOnly Property Database As MyriadDatabase
        ''' <summary>
        ''' Only ItemAttributes rows for this station id are deleted and inserted; the item's
        ''' attributes for other stations are left alone.
        ''' </summary>
        Public ReadOnly Property AttributesStationId As Integer
        Public ReadOnly Property SilentMode As Boolean
        ''' <summary>
        ''' May be Nothing; every progress call goes through ?. and is then skipped.
        ''' </summary>
        Public Property Progress As ProgressClass
        Public Property Params As New ImportParams

        Public Sub New(mediaIds As List(Of Integer), database As MyriadDatabase, attributesStationId As Integer, silentMode As Boolean)
            Me.MediaIds = mediaIds
            Me.Database = database
            Me.AttributesStationId = attributesStationId
            Me.SilentMode = silentMode
        End Sub

        ''' <summary>
        ''' Copies the fields that Params selects from the older database's row of each media id (in
        ''' Songs, else in Links; its HDReference read as a number) onto the media item, and
        ''' returns the number of items updated; an id without an item or a row is left out.
        ''' </summary>
        Public Async Function RunImportAsync(source As DatabaseDescription) As Task(Of Integer)
            ' Source rows by media id, with whether each came from Songs, which later sets
            ' ItemType.
            Dim rows As New Dictionary(Of Integer, (Row As Dictionary(Of String, Object), IsSong As Boolean))
            Dim wanted As New HashSet(Of Integer)(MediaIds)
            ' The older database is reached through the playout database's SQL settings and closed
            ' before any item is written, so every matching row is held in memory.
            Using connection As SqlConnection = Database.FileLocations.SqlConnectionSettings.GetDatabaseConnection(source.DBName, SilentMode)
                For Each table As String In {"Songs", "Links"}
                    ' HDReference > '' keeps rows whose reference is not blank (a NULL fails the
                    ' comparison); ReadRow turns each row into a name-to-value dictionary.
                    For Each row In Await ReadAsync(connection, $"SELECT * FROM [{table}] WHERE HDReference > ''", AddressOf ReadRow)
                        ' Val reads the leading number: "1000" gives 1000, "1000a" gives 1000 and
                        ' "abc" gives 0.
                        Dim mediaId As Integer = CInt(Val(row("HDReference")))
                        ' Songs is read before Links and the first row kept wins, so an id in both
                        ' tables takes its Songs row.
                        If wanted.Contains(mediaId) AndAlso Not rows.ContainsKey(mediaId) Then rows(mediaId) = (row, table = "Songs")
                    Next
                Next
            End Using

            Dim updated As Integer
            For i As Integer = 0 To MediaIds.Count - 1
                ' Counts every listed id, found or not, so the bar ends full: the third of ten ids
                ' shows 3 of 10.
                Progress?.CurrentAction?.SetProgress(i + 1, MediaIds.Count)
                Dim item As MediaItem = Database.Media.ReadItem(MediaIds(i), SilentMode)
                ' An id with no item, or whose item has no source row, is skipped without being
                ' counted.
                If item Is Nothing OrElse Not rows.ContainsKey(item.MediaId) Then Continue For
                Dim row As Dictionary(Of String, Object) = rows(item.MediaId).Row
                ' A media item always has a title, so a blank one is not copied.
                If Params.ImportTitle AndAlso Text(row, "Title") > "" Then item.Title = Text(row, "Title")
                ' Unlike the title, these fields take a blank or NULL column as an empty string
                ' and so are cleared.
                If Params.ImportArtists Then item.Artist = Text(row, "Artists")
                If Params.ImportDescription Then item.Description = Text(row, "Description")
                If Params.ImportDisplayAs Then item.DisplayAs = Text(row, "DisplayAs")
                If Params.ImportAlbum Then item.Album = Text(row, "Album")
                ' Categories and the like are of an item type (song categories, link categories).
                If Params.ImportItemType Then item.ItemType = If(rows(item.MediaId).IsSong, MediaItemTypes.Song, MediaItemTypes.Link)
                ' A NULL column gives False here and 0 for the year.
                If Params.ImportIsSweeper Then item.IsSweeper = CBool(If(row("IsSweeper"), False))
                If Params.ImportYear Then item.Year = CInt(If(row("Year"), 0))
                If Params.ImportRunDates Then
                    ' A NULL date gives Nothing, which clears the run date.
                    item.RunStartDateUtc = LocalToUtc(row("StartDate"))
                    item.RunEndDateUtc = LocalToUtc(row("EndDate"))
                End If
                If Params.ImportHourRestrictions Then item.HourRestrictions = Text(row, "HourRestrictions")
                For Each field As (Import As Boolean, Name As String) In {(Params.ImportCRTitle, "Title"), (Params.ImportCRISRC, "ISRC"), (Params.ImportCRLicense, "License"), (Params.ImportCRLyricist, "Lyricist"),
                        (Params.ImportCRComposer, "Composer"), (Params.ImportCRPerformer, "Performer"), (Params.ImportCRPromoter, "Promoter"), (Params.ImportCRPublisher, "Publisher"),
                        (Params.ImportCRRecordLabel, "RecordLabel"), (Params.ImportCRRecordingNumber, "RecordingNumber"), (Params.ImportCRCustom1, "Custom1"),
                        (Params.ImportCRCustom2, "Custom2"), (Params.ImportCRCustom3, "Custom3")}
                    If Not field.Import Then Continue For
                    ' Removing first means a blank source value leaves no entry for the field
                    ' rather than an empty one.
                    item.Copyright.Remove(field.Name)
                    If Text(row, "CR" & field.Name) > "" Then item.Copyright(field.Name) = Text(row, "CR" & field.Name)
                Next
                ' MediaImporter's OverwriteIfDateNewer compares a file's write time against this
                ' edit time, so only files written after this import would replace the item there.
                item.EditedDateUtc = Date.UtcNow
                Await Database.Media.WriteItemAsync(item)

                ' Attributes go to the playout database after the item itself is written, over a
                ' connection opened for each item.
                Using connection As SqlConnection = Database.OpenConnection()
                    For Each attribute As (Import As Boolean, Type As AttributeTypeInfo.AttributesTypeEnum, Column As String) In {(Params.ImportCategory, AttributeTypeInfo.AttributesTypeEnum.Category, "Category"), (Params.ImportType, AttributeTypeInfo.AttributesTypeEnum.Type, "Type"),
                            (Params.ImportGender, AttributeTypeInfo.AttributesTypeEnum.Gender, "Gender"), (Params.ImportEra, AttributeTypeInfo.AttributesTypeEnum.Era, "Era"),
                            (Params.ImportCharacteristics, AttributeTypeInfo.AttributesTypeEnum.Characteristic, "Characteristics")}
                        If Not attribute.Import Then Continue For
                        ' Deleting then inserting replaces the item's attributes of this type
                        ' rather than merging them; a blank column leaves the item with none.
                        Await ExecuteAsync(connection, "DELETE FROM ItemAttributes WHERE MediaId = @id AND AttributesStationId = @station AND AttributeType = @type",
                                           "@id", item.MediaId, "@station", AttributesStationId, "@type", CInt(attribute.Type))
                        ' One number each, but characteristics are a list ("2,5"); 0 is none.
                        For Each value As Integer In Text(row, attribute.Column).Split(","c).Select(Function(v) CInt(Val(v))).Where(Function(v) v > 0).Distinct
                            Await ExecuteAsync(connection, "INSERT INTO ItemAttributes (MediaId, AttributesStationId, AttributeType, Value) VALUES (@id, @station, @type, @value)",
                                               "@id", item.MediaId, "@station", AttributesStationId, "@type", CInt(attribute.Type), "@value", value)
                        Next
                    Next
                End Using
                ' Reached only when every write succeeded; an exception from any write ends the
                ' run, with the earlier items already written.
                updated += 1
            Next
            Return updated
        End Function

        ''' <summary>
        ''' Column names match case-insensitively and a DBNull becomes Nothing, which Text and the
        ''' If(…, default) calls rely on.
        ''' </summary>
        Private Shared Function ReadRow(r As IDataRecord) As Dictionary(Of String, Object)
            Return Enumerable.Range(0, r.FieldCount).ToDictionary(Function(i) r.GetName(i), Function(i) If(r.IsDBNull(i), Nothing, r.GetValue(i)), StringComparer.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' The column must exist in the row, as the dictionary indexer throws otherwise; a NULL
        ''' gives an empty string.
        ''' </summary>
        Private Shared Function Text(row As Dictionary(Of String, Object), name As String) As String
            Return If(row(name), "").ToString
        End Function

        ''' <summary>The older database keeps local times.</summary>
        Private Shared Function LocalToUtc(value As Object) As Date?
            ' ToUniversalTime treats a Date of unspecified kind as local, which is how SQL
            ' Server's datetime values are read: 12:00 at UTC+1 becomes 11:00 UTC.
            Return If(value Is Nothing, Nothing, CType(CDate(value).ToUniversalTime, Date?))
        End Function

    End Class

End Namespace
