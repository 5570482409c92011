Imports System.Globalization
Imports System.IO
Imports System.Reflection

Namespace Common6

    ''' <summary>
    ''' General helpers: command-line arguments, dates, files and folders.
    ''' </summary>
    Public Module BRGeneral

        Public Enum CheckDirectoryResultsEnum
            Valid
            ValidButMissing
            NotSpecified
            InvalidPath
        End Enum

        ''' <summary>
        ''' The value of an argument written /name=value (name matched ignoring case, surrounding
        ''' quotes removed), or "" when it isn't there. /name alone, with no "=", gives "".
        ''' </summary>
        Public Function GetArgStringSection(args As String(), name As String) As String
            For Each arg As String In args
                If arg.StartsWith(name & "=", StringComparison.InvariantCultureIgnoreCase) Then
                    Return arg.Substring(name.Length + 1).Trim(""""c)
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Reads a date as the command lines write it: an ISO date with an optional time after T
        ''' (2019-03-01T00:00:00), or the relative forms nowday[+/-days] and nowhour[+/-hours],
        ''' e.g. nowday+1T11:59:59 and nowdayTnowhour+1. The result has no kind. A date alone is its
        ''' midnight, or with endOfDay (the end of a range) its last second.
        ''' </summary>
        Public Function ParseDate(text As String, Optional endOfDay As Boolean = False) As Date
            Dim parts As String() = text.Trim.Split({"T"c, "t"c}, 2)
            Dim datePart As String = parts(0)
            Dim day As Date
            If datePart.StartsWith("nowday", StringComparison.InvariantCultureIgnoreCase) Then
                day = Date.Today.AddDays(Val(datePart.Substring(6)))
            Else
                day = Date.Parse(datePart, CultureInfo.InvariantCulture).Date
            End If
            If parts.Length = 1 OrElse parts(1) = "" Then Return Date.SpecifyKind(If(endOfDay, day.AddDays(1).AddSeconds(-1), day), DateTimeKind.Unspecified)

            Dim timePart As String = parts(1)
            Dim result As Date
            If timePart.StartsWith("nowhour", StringComparison.InvariantCultureIgnoreCase) Then
                result = day.AddHours(Date.Now.Hour + Val(timePart.Substring(7)))
            Else
                result = day.Add(TimeSpan.Parse(timePart, CultureInfo.InvariantCulture))
            End If
            Return Date.SpecifyKind(result, DateTimeKind.Unspecified)
        End Function

        Public Function CheckFileExists(fileName As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(fileName) AndAlso File.Exists(fileName)
        End Function

        ''' <summary>
        ''' Whether a folder path can be used: Valid when it exists, ValidButMissing when it could
        ''' be created (the caller allows a missing folder), otherwise why not.
        ''' </summary>
        Public Function CheckDirectoryIsValid(directoryPath As String, Optional allowMissing As Boolean = True) As CheckDirectoryResultsEnum
            If String.IsNullOrWhiteSpace(directoryPath) Then Return CheckDirectoryResultsEnum.NotSpecified
            Try
                Dim fullPath As String = Path.GetFullPath(directoryPath)
                If Directory.Exists(fullPath) Then Return CheckDirectoryResultsEnum.Valid
                If File.Exists(fullPath) Then Return CheckDirectoryResultsEnum.InvalidPath
                Return CheckDirectoryResultsEnum.ValidButMissing
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is PathTooLongException
                Return CheckDirectoryResultsEnum.InvalidPath
            End Try
        End Function

        ''' <summary>
        ''' Deletes a file, also when it is read-only (files copied from a share often are).
        ''' </summary>
        Public Sub DFSDelete(fileName As String)
            If Not File.Exists(fileName) Then Exit Sub
            File.SetAttributes(fileName, FileAttributes.Normal)
            File.Delete(fileName)
        End Sub

        ''' <summary>
        ''' The named column of the reader's current row, or defaultValue when it is NULL.
        ''' </summary>
        Public Function SafeItem(Of T)(reader As IDataRecord, columnName As String, defaultValue As T) As T
            Dim value As Object = reader(columnName)
            If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
            Return CType(value, T)
        End Function

        Public Function GetApplicationInformationalVersion(Optional includeSuffix As Boolean = True) As String
            Dim entry As Assembly = If(Assembly.GetEntryAssembly, Assembly.GetExecutingAssembly)
            Dim informational = entry.GetCustomAttribute(Of AssemblyInformationalVersionAttribute)()
            ' Every caller asks for the suffix (e.g. "+commit"), so it is kept.
            Return If(informational?.InformationalVersion, entry.GetName.Version.ToString)
        End Function

    End Module

End Namespace
