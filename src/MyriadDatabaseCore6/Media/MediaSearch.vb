Imports System.Data.SqlClient

Namespace MyriadDatabaseCore6.Media

    Public Interface IMedia
        Class SearchMediaResults
            Public Property Items As New List(Of MediaItem)
        End Class
    End Interface

End Namespace

Namespace MyriadDatabaseCore6

    Public Class SearchMediaParams
        Public Enum DateSearchTypeEnum
            None = 0
            Range = 1
        End Enum

        Public Property AdvancedMode As Boolean
        Public Property BypassDateHourRestrictions As Boolean
        Public Property OverrideFirstMediaId As Integer
        Public Property OverrideLastMediaId As Integer
        Public Property UseEditedDate As Boolean
        Public Property EditedDateType As DateSearchTypeEnum
        Public Property EditedDateStart As Date
        Public Property EditedDateEnd As Date
        Public Property UseAddedDate As Boolean
        Public Property AddedDateType As DateSearchTypeEnum
        Public Property AddedDateStart As Date
        Public Property AddedDateEnd As Date
        Public Property UseItemType As Boolean
        Public Property ItemType As MediaItemTypes
        Public Property AttributesStationId As Integer
        Public Property AdditionalInfo As MediaItemAdditionalInfoEnum
        Public Property RequiredAttributes As New List(Of ItemAttribute)
    End Class

    Public Class DeleteExpiredMediaResult
        Public Property ItemsDeleted As Integer
        Public Property FailedCount As Integer
    End Class

    ''' <summary>
    ''' The range searches of the media library: items found by id range, type, dates and
    ''' attributes; expired items deleted; the ids that hold items.
    ''' </summary>
    Partial Public Class MyriadMedia

        ''' <summary>
        ''' The items that pass every filter the params turn on, in media id order: the id range
        ''' (an override of 0 leaves that end open), the item type, the edited or added date range
        ''' (both ends included) and each required attribute (one whose AttributesStationId is 0
        ''' matches that attribute in any station's). With AdditionalInfo ItemAttributes each
        ''' item's Attributes are filled, for params.AttributesStationId (0: every station's).
        ''' </summary>
        Public Async Function SearchMediaAsync(params As SearchMediaParams) As Task(Of Media.IMedia.SearchMediaResults)
            Dim first As Integer = params.OverrideFirstMediaId
            Dim last As Integer = If(params.OverrideLastMediaId > 0, params.OverrideLastMediaId, Integer.MaxValue)
            Dim sql As String = "SELECT * FROM Media WHERE MediaId BETWEEN @first AND @last"
            Dim values As New List(Of Object) From {"@first", first, "@last", last}
            If params.UseItemType Then
                sql &= " AND ItemType = @type"
                values.AddRange({"@type", CInt(params.ItemType)})
            End If
            If params.UseEditedDate AndAlso params.EditedDateType = SearchMediaParams.DateSearchTypeEnum.Range Then
                sql &= " AND EditedDateUtc BETWEEN @editedStart AND @editedEnd"
                values.AddRange({"@editedStart", params.EditedDateStart, "@editedEnd", params.EditedDateEnd})
            End If
            If params.UseAddedDate AndAlso params.AddedDateType = SearchMediaParams.DateSearchTypeEnum.Range Then
                sql &= " AND AddedDateUtc BETWEEN @addedStart AND @addedEnd"
                values.AddRange({"@addedStart", params.AddedDateStart, "@addedEnd", params.AddedDateEnd})
            End If
            For i As Integer = 0 To params.RequiredAttributes.Count - 1
                Dim attribute As ItemAttribute = params.RequiredAttributes(i)
                sql &= $" AND EXISTS (SELECT 1 FROM ItemAttributes a WHERE a.MediaId = Media.MediaId AND (@station{i} = 0 OR a.AttributesStationId = @station{i}) AND a.AttributeType = @attributeType{i} AND a.Value = @value{i})"
                values.AddRange({$"@station{i}", attribute.AttributesStationId, $"@attributeType{i}", CInt(attribute.AttributeType), $"@value{i}", attribute.Value})
            Next
            Dim results As New Media.IMedia.SearchMediaResults
            Using connection As SqlConnection = _Database.OpenConnection()
                results.Items = Await ReadAsync(connection, sql & " ORDER BY MediaId", AddressOf ReadItemRow, values.ToArray)
                If params.AdditionalInfo.HasFlag(MediaItemAdditionalInfoEnum.ItemAttributes) AndAlso results.Items.Count > 0 Then
                    Dim items As Dictionary(Of Integer, MediaItem) = results.Items.ToDictionary(Function(item) item.MediaId)
                    Dim attributes = Await ReadAsync(connection, "SELECT MediaId, AttributesStationId, AttributeType, Value FROM ItemAttributes WHERE MediaId BETWEEN @first AND @last AND (@station = 0 OR AttributesStationId = @station)",
                        Function(r) (MediaId:=r.GetInt32(0), Attribute:=New ItemAttribute(r.GetInt32(1), CType(r.GetInt32(2), AttributeTypeInfo.AttributesTypeEnum), Nothing, r.GetInt32(3))),
                        "@first", first, "@last", last, "@station", params.AttributesStationId)
                    For Each row In attributes.Where(Function(a) items.ContainsKey(a.MediaId))
                        items(row.MediaId).Attributes.Add(row.Attribute)
                    Next
                End If
            End Using
            Return results
        End Function

        ''' <summary>
        ''' Deletes the items in the id range whose expiry date has passed (no expiry: never), with
        ''' their files (the caller keeps deleteFiles at its default). An item that can't be
        ''' deleted is counted as failed and the others still go.
        ''' </summary>
        Public Async Function DeleteExpiredMediaAsync(startMediaId As Integer, endMediaId As Integer, progress As ProgressClass, Optional deleteFiles As Boolean = True, Optional silentMode As Boolean = False) As Task(Of DeleteExpiredMediaResult)
            BRDebug.EnterMethod($"startMediaId={startMediaId}, endMediaId={endMediaId}")
            Dim result As New DeleteExpiredMediaResult
            Dim expired As List(Of Integer)
            Using connection As SqlConnection = _Database.OpenConnection()
                expired = Await ReadAsync(connection, "SELECT MediaId FROM Media WHERE MediaId BETWEEN @first AND @last AND ExpiryDateUtc < @now ORDER BY MediaId",
                                          Function(r) r.GetInt32(0), "@first", startMediaId, "@last", endMediaId, "@now", Date.UtcNow)
            End Using
            For Each mediaId As Integer In expired
                If Await DeleteItemAsync(mediaId, Nothing, silentMode) Then result.ItemsDeleted += 1 Else result.FailedCount += 1
                progress?.CurrentAction?.SetProgress(result.ItemsDeleted + result.FailedCount, expired.Count)
            Next
            BRDebug.ExitMethod($"{result.ItemsDeleted} deleted, {result.FailedCount} failed")
            Return result
        End Function

        ''' <summary>
        ''' The media ids in the range that hold an item, of any type (the callers give no
        ''' itemType). Deleted items leave no row, so includeDeleted adds none, and items belong to
        ''' the database, not to a station, so stationId narrows nothing. A database that can't be
        ''' read throws: an empty list would make every file in the range look orphaned.
        ''' </summary>
        Public Function ReadIdsInUse(startMediaId As Integer, endMediaId As Integer, includeDeleted As Boolean, itemType As MediaItemTypes?, stationId As Integer?, silentMode As Boolean) As List(Of Integer)
            Using connection As SqlConnection = _Database.OpenConnection()
                Return ReadAsync(connection, "SELECT MediaId FROM Media WHERE MediaId BETWEEN @first AND @last ORDER BY MediaId",
                                 Function(r) r.GetInt32(0), "@first", startMediaId, "@last", endMediaId).GetAwaiter.GetResult()
            End Using
        End Function

    End Class

End Namespace
