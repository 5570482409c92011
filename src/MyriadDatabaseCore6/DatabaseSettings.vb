Imports System.Data.SqlClient
Imports Newtonsoft.Json

Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' The playout database's settings: rows of its Settings table under station 0, read by name
    ''' with a default in code. The groups (Media, Remote) are one row each, as JSON, so that what a
    ''' row lacks keeps its default.
    ''' </summary>
    Partial Public Class DatabaseSettings

        Private ReadOnly _Database As MyriadDatabase

        Public ReadOnly Property Media As New MediaSettings
        Public ReadOnly Property Remote As New RemoteSettings

        Public Sub New(database As MyriadDatabase)
            _Database = database
        End Sub

        Default Public Property Item(name As String, defaultValue As String) As String
            Get
                Using connection As SqlConnection = _Database.OpenConnection()
                    Return If(CStr(ScalarAsync(connection, "SELECT Value FROM Settings WHERE StationId = 0 AND Name = @name", "@name", name).GetAwaiter.GetResult()), defaultValue)
                End Using
            End Get
            Set(value As String)
                Using connection As SqlConnection = _Database.OpenConnection()
                    ExecuteAsync(connection, "DELETE FROM Settings WHERE StationId = 0 AND Name = @name; INSERT INTO Settings (StationId, Name, Value) VALUES (0, @name, @value)",
                                 "@name", name, "@value", value).GetAwaiter.GetResult()
                End Using
            End Set
        End Property

        Friend Sub ReadGroups()
            Dim media As String = Item(NameOf(Me.Media), "")
            If media > "" Then JsonConvert.PopulateObject(media, Me.Media)
            Dim remote As String = Item(NameOf(Me.Remote), "")
            If remote > "" Then JsonConvert.PopulateObject(remote, Me.Remote)
        End Sub

        Friend Sub WriteGroups()
            Item(NameOf(Media), "") = JsonConvert.SerializeObject(Media)
            Item(NameOf(Remote), "") = JsonConvert.SerializeObject(Remote)
        End Sub

        Public Class MediaSettings
            Public Property MaxMediaId As Integer = 99999
            Public Property DefaultImageFileExtension As String = "jpg"
            Public Property PrimaryAudioFormat As New Multimedia6.AudioFormat With {.FormatType = Multimedia6.AudioFormat.FormatTypeEnum.Wav}
            ''' <summary>The folder of the media files; "" for the default (see MyriadMedia.MediaFolder).</summary>
            Public Property MediaFolder As String = ""
            ''' <summary>The folder of the items' previews; "" for the default (see MyriadMedia.PreviewsFolder).</summary>
            Public Property PreviewsFolder As String = ""
            ''' <summary>A preview is a small copy for listening over a slow link: mono 22 kHz MP3 at 32 kbps.</summary>
            Public Property PreviewAudioFormat As New Multimedia6.AudioFormat With {.FormatType = Multimedia6.AudioFormat.FormatTypeEnum.Mp3, .BitRate = 32, .Channels = 1, .SampleRate = 22050}

            ''' <summary>
            ''' The title (no folder, no extension) an exported item's file is named with:
            ''' filenameFormat ("" for "{Title}") with {MediaId}, {Title}, {Artist} and
            ''' {ExternalReference} filled in, and what a file name can't hold made "_".
            ''' </summary>
            Public Function GetExportFiletitle(item As MediaItem, filenameFormat As String) As String
                Dim title As String = If(filenameFormat > "", filenameFormat, "{Title}").Replace("{MediaId}", CStr(item.MediaId)).
                    Replace("{Title}", item.Title).Replace("{Artist}", item.Artist).Replace("{ExternalReference}", item.ExternalReference)
                For Each c As Char In IO.Path.GetInvalidFileNameChars()
                    title = title.Replace(c, "_"c)
                Next
                Return title.Trim
            End Function
        End Class

        Public Class RemoteSettings
            Public Property ConnectToRemotePlayout As Boolean
            Public Property StoreReplicationInformation As Boolean
        End Class

    End Class

End Namespace
