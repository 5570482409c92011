Imports System.IO
Imports Newtonsoft.Json.Linq

Namespace Multimedia6

    ''' <summary>
    ''' An audio file format: its type and, for compressed types, the bit rate in kbps; channels
    ''' and sample rate (Hz) when they are fixed (0: as the source has them).
    ''' </summary>
    Public Class AudioFormat
        Public Enum FormatTypeEnum
            Unknown = 0
            Wav = 1
            Mp3 = 2
            Mp2 = 3
            Aacp = 4
            Flac = 5
            Ogg = 6
        End Enum

        Public Property FormatType As FormatTypeEnum
        Public Property BitRate As Integer
        Public Property Channels As Integer
        Public Property SampleRate As Integer
    End Class

    ''' <summary>
    ''' What ffprobe reads from an audio file: its length and its title and artist tags ("" when
    ''' it has none).
    ''' </summary>
    Public Class AudioFileInfo
        Public Property Length As TimeSpan
        Public Property Title As String = ""
        Public Property Artist As String = ""
    End Class

    ''' <summary>
    ''' Audio files through Debian's ffmpeg and ffprobe, started as processes: they read and write
    ''' every format the library stores or exports.
    ''' </summary>
    Public Module Multimedia

        ''' <summary>
        ''' The file extension of each format type; the first one of a type is the one it is
        ''' written with (ffmpeg picks the container and codec from it).
        ''' </summary>
        Private ReadOnly _Extensions As (Extension As String, FormatType As AudioFormat.FormatTypeEnum)() = {
            (".wav", AudioFormat.FormatTypeEnum.Wav), (".mp3", AudioFormat.FormatTypeEnum.Mp3), (".mp2", AudioFormat.FormatTypeEnum.Mp2),
            (".m4a", AudioFormat.FormatTypeEnum.Aacp), (".aac", AudioFormat.FormatTypeEnum.Aacp), (".flac", AudioFormat.FormatTypeEnum.Flac),
            (".ogg", AudioFormat.FormatTypeEnum.Ogg)}

        Public Function GetAudioFormatTypeFromFileExtension(fileName As String) As AudioFormat.FormatTypeEnum
            Dim extension As String = Path.GetExtension(If(fileName, ""))
            Return _Extensions.FirstOrDefault(Function(e) e.Extension.Equals(extension, StringComparison.OrdinalIgnoreCase)).FormatType
        End Function

        Public Function GetFileExtension(formatType As AudioFormat.FormatTypeEnum) As String
            Return If(_Extensions.FirstOrDefault(Function(e) e.FormatType = formatType).Extension, ".wav")
        End Function

        ''' <summary>
        ''' Reads the file's length and tags; throws when ffprobe can't read it as audio.
        ''' </summary>
        Public Function ReadAudioFileInfo(fileName As String) As AudioFileInfo
            Dim json As JObject = JObject.Parse(RunTool("ffprobe", $"-v error -show_entries format=duration:format_tags:stream_tags -of json ""{fileName}"""))
            Dim format As JObject = json.Value(Of JObject)("format")
            Dim duration As Double
            If format Is Nothing OrElse Not Double.TryParse(format.Value(Of String)("duration"), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, duration) Then
                Throw New InvalidDataException($"{Path.GetFileName(fileName)} is not an audio file")
            End If
            ' Tag names differ in case between formats (title in ID3 and WAV, TITLE in Vorbis); Ogg
            ' keeps its tags on the audio stream rather than the container.
            Dim tags As JObject = If(format.Value(Of JObject)("tags"), CType(json.SelectToken("streams[0].tags"), JObject))
            Return New AudioFileInfo With {.Length = TimeSpan.FromSeconds(duration),
                .Title = If(tags?.GetValue("title", StringComparison.OrdinalIgnoreCase)?.ToString, ""),
                .Artist = If(tags?.GetValue("artist", StringComparison.OrdinalIgnoreCase)?.ToString, "")}
        End Function

        ''' <summary>
        ''' Writes source to destination in the format its extension names, at the format's bit rate,
        ''' channels and sample rate when it has them; the tags go with it.
        ''' </summary>
        Public Sub ConvertAudioFile(source As String, destination As String, format As AudioFormat)
            Dim options As String = If(format?.BitRate > 0, $"-b:a {format.BitRate}k ", "")
            If format?.Channels > 0 Then options &= $"-ac {format.Channels} "
            If format?.SampleRate > 0 Then options &= $"-ar {format.SampleRate} "
            RunTool("ffmpeg", $"-nostdin -v error -y -i ""{source}"" -vn {options}""{destination}""")
        End Sub

        ''' <summary>
        ''' Runs ffmpeg or ffprobe and returns what it wrote; throws with its error text when it fails.
        ''' </summary>
        Private Function RunTool(tool As String, arguments As String) As String
            Dim info As New ProcessStartInfo(tool, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using process As Process = Process.Start(info)
                Dim errors As Task(Of String) = process.StandardError.ReadToEndAsync()
                Dim output As String = process.StandardOutput.ReadToEnd()
                process.WaitForExit()
                If process.ExitCode <> 0 Then Throw New InvalidDataException($"{tool}: {errors.Result.Trim}")
                Return output
            End Using
        End Function

    End Module

End Namespace
