''' <summary>
''' Creates a folder if it does not already exist, and reports through its Boolean result whether
''' the folder is there afterwards. Errors from checking or creating are passed to ReportError with
''' the caller's silent flag and turned into False rather than thrown.
''' </summary>
Public Class SharedMethods

    Public Shared Function CreateDirectory(directory As String, Optional silentMode As Boolean = False) As Boolean
        EnterMethod($"Directory='{directory}',SilentMode={silentMode.ToString}")

        ' Only one trailing backslash is removed. "C:\Temp\" becomes "C:\Temp", and "\" becomes
        ' empty, which returns False.
        If directory.EndsWith("\") Then directory = directory.Substring(0, directory.Length - 1)
        If directory = "" Then
            ExitMethod("No Directory specified (post removal of any trailing \)")
            Return False
        End If

        Try
            'check to see if it already exists
            If System.IO.Directory.Exists(directory) Then
                ExitMethod("Directory already exists")
                Return True
            End If
        Catch ex As Exception
            ReportError($"checking to see if the folder '{directory}' exists", ex, silentMode)
            ExitMethod()
            Return False
        End Try

        Try
            Append("Need to create folder")

            Dim result As System.IO.DirectoryInfo = System.IO.Directory.CreateDirectory(directory)
            If result Is Nothing Then
                ExitMethod("Really not sure what happened then, somehow a nothing was returned from CreateDirectory")
                Return False
            Else

                ExitMethod("Success")
                Return True
            End If
        Catch ex As Exception
            ReportError($"checking to see if the folder '{directory}' exists", ex, silentMode)
            ExitMethod()
            Return False
        End Try

    End Function

End Class
