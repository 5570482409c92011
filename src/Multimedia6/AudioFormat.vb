Namespace Multimedia6

    ''' <summary>
    ''' An audio file format: its type and, for compressed types, the bit rate in kbps.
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
    End Class

    Public Module Multimedia

        Public Function GetAudioFormatTypeFromFileExtension(fileName As String) As AudioFormat.FormatTypeEnum
            Throw New NotImplementedException()
        End Function

    End Module

End Namespace
