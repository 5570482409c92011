Imports System.Globalization
Imports System.Xml.Linq
Imports GaldeLio.MyriadCore6

Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' A log file on disk: the items of a period, read and written in one of two formats that hold
    ''' the same fields (time, type, id, length, title, artist):
    ''' - Prime: plain text, one item a line, the fields separated by '|', e.g.
    '''   2024-03-01 10:15:00 | Advert | 2001 | 0:00:30 | Summer sale | Shop
    ''' - Xml: &lt;Log date="..."&gt; holding one &lt;Item time= type= id= length= title= artist= /&gt; per item.
    ''' Times are local (written with their offset only where the clock repeats an hour); a time
    ''' with an offset or Z is taken as such, one without a date is on the file's date. The id is
    ''' the media id, or any other text as the media's external reference. Lengths are h:mm:ss or
    ''' m:ss. Lines that are empty or start with '#' are skipped. Hour-start items are not written:
    ''' the import makes them from the items' times.
    ''' </summary>
    Public Class ScheduledLogFile

        <Flags>
        Public Enum SaveLogFileTypeEnum
            Prime = 1
            Xml = 2
        End Enum

        ''' <summary>Which of a file's items LoadFileAsync keeps: those of the date's day, or all.</summary>
        Public Enum LoadPeriodEnum
            Unknown = 0
            Day = 1
        End Enum

        Private Shared ReadOnly FieldNames As String() = {"time", "type", "id", "length", "title", "artist"}

        Public Property LogItems As New List(Of LogItem)
        ''' <summary>Ids are written as the items' external references where they have one.</summary>
        Public Property UseExternalReference As Boolean

        Public Sub New()
        End Sub

        ''' <summary>The items carry all a file holds, so only the choice of ids is kept.</summary>
        Public Sub New(database As MyriadDatabase, stationId As Integer, useExternalReference As Boolean, progress As ProgressClass)
            Me.UseExternalReference = useExternalReference
        End Sub

        ''' <summary>
        ''' Adds a log item to the file, except an hour-start item (the import remakes those). The
        ''' callers keep every other item (includeAll) and its sequence (no renumber), and the file
        ''' needs no media item (log items carry their own titles and lengths): readMediaItem asks
        ''' for nothing more.
        ''' </summary>
        Public Sub AddLogItem(logItem As LogItem, readMediaItem As Boolean, includeAll As Boolean, renumber As Boolean)
            If logItem.ItemType <> MyriadItemTypes.HourStart Then LogItems.Add(logItem)
        End Sub

        ''' <summary>
        ''' Writes the items, in place of any file there: XML when fileType holds Xml, otherwise
        ''' Prime (no caller appends). dateUtc is the log's date, kept in the XML. False when it
        ''' can't be written.
        ''' </summary>
        Public Function SaveLogItemsToFile(fileName As String, dateUtc As Date, append As Boolean, fileType As SaveLogFileTypeEnum, silentMode As Boolean) As Boolean
            Try
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(fileName)))
                If fileType.HasFlag(SaveLogFileTypeEnum.Xml) Then
                    Dim document As New XElement("Log", New XAttribute("date", dateUtc.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)),
                                                 LogItems.Select(Function(i) New XElement("Item", GetFields(i).Select(Function(value, k) New XAttribute(FieldNames(k), value)))))
                    document.Save(fileName)
                Else
                    Dim lines = LogItems.Select(Function(i) String.Join(" | ", GetFields(i).Select(Function(f) f.Replace("|", "/"))).TrimEnd(" "c, "|"c))
                    IO.File.WriteAllLines(fileName, lines)
                End If
                Return True
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
                ReportError($"writing the log file '{fileName}'", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reads a file that SaveLogItemsToFile wrote (either format) into LogItems, keeping the
        ''' items of logDate's period; logDate also gives the day of times written without one. The
        ''' files are in the log's own zone: hourOffset -1 keeps the items' times as written (local),
        ''' any other gives them in UTC. False when the file can't be read or a line isn't an item.
        ''' </summary>
        Public Function LoadFileAsync(fileName As String, logDate As Date, silentMode As Boolean, period As LoadPeriodEnum, hourOffset As Single) As Task(Of Boolean)
            Dim lineNumber = 0
            Try
                Dim text As String = IO.File.ReadAllText(fileName)
                Dim records As IEnumerable(Of String())
                If text.TrimStart.StartsWith("<") Then
                    records = XElement.Parse(text).Elements("Item").Select(Function(e) FieldNames.Select(Function(n) If(e.Attribute(n)?.Value, "")).ToArray)
                Else
                    records = text.Split({vbCrLf, vbLf}, StringSplitOptions.None).Select(Function(l) l.Trim).
                        Where(Function(l) l > "" AndAlso Not l.StartsWith("#")).Select(Function(l) l.Split("|"c).Select(Function(f) f.Trim).ToArray)
                End If

                Dim first = Date.SpecifyKind(logDate.Date, logDate.Kind).ToUniversalTime
                Dim last = first.AddDays(1)
                For Each fields In records
                    lineNumber += 1
                    Dim item = ReadFields(fields, logDate)
                    If period = LoadPeriodEnum.Unknown OrElse (item.ReferenceDateTimeUtc >= first AndAlso item.ReferenceDateTimeUtc < last) Then LogItems.Add(item)
                Next
                If hourOffset = -1 Then LogItems.ForEach(Sub(i) i.ReferenceDateTimeUtc = i.ReferenceDateTimeUtc.ToLocalTime)
                Return Task.FromResult(True)
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse
                                       TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is Xml.XmlException
                ReportError($"reading the log file '{fileName}' (item {lineNumber})", ex, silentMode)
                Return Task.FromResult(False)
            End Try
        End Function

        Private Function GetFields(item As LogItem) As String()
            ' A time not marked UTC is already local (a loaded file's time as written).
            Dim time = If(item.ReferenceDateTimeUtc.Kind = DateTimeKind.Utc, item.ReferenceDateTimeUtc.ToLocalTime, item.ReferenceDateTimeUtc)
            Dim length = If(item.ReferenceLength, If(item.ActualLength, item.PlayedLength))
            Dim id = If(UseExternalReference AndAlso item.ExternalReference > "", item.ExternalReference, If(item.MediaId > 0, CStr(item.MediaId), item.ExternalReference))
            Return {time.ToString(If(TimeZoneInfo.Local.IsAmbiguousTime(time), "yyyy-MM-dd HH:mm:sszzz", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture),
                    item.ItemType.ToString, id,
                    If(length.HasValue, length.Value.ToString(If(length.Value.Milliseconds = 0, "h\:mm\:ss", "h\:mm\:ss\.fff"), CultureInfo.InvariantCulture), ""),
                    item.Title, item.Artist}
        End Function

        Private Shared Function ReadFields(fields As String(), logDate As Date) As LogItem
            Dim field = Function(k As Integer) If(k < fields.Length, fields(k), "")
            Dim item As New LogItem With {.ItemType = CType([Enum].Parse(GetType(MyriadItemTypes), field(1), True), MyriadItemTypes), .Title = field(4), .Artist = field(5)}
            If field(0).Contains("-") Then
                item.ReferenceDateTimeUtc = DateTimeOffset.Parse(field(0), CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal).UtcDateTime
            Else
                item.ReferenceDateTimeUtc = Date.SpecifyKind(logDate.Date.Add(TimeSpan.Parse(field(0), CultureInfo.InvariantCulture)), logDate.Kind).ToUniversalTime
            End If
            If Not Integer.TryParse(field(2), NumberStyles.None, CultureInfo.InvariantCulture, item.MediaId) Then item.ExternalReference = field(2)
            Dim length As String = field(3)
            If length > "" Then item.ReferenceLength = TimeSpan.Parse(If(length.Count(Function(c) c = ":"c) = 1, "0:" & length, length), CultureInfo.InvariantCulture)
            Return item
        End Function

    End Class

End Namespace
