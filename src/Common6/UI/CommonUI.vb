Imports System.Globalization
Imports System.Threading

Namespace Common6

    ''' <summary>
    ''' The debug settings that the program hands each library's shared class (CommonShared,
    ''' DirectoryShared and the like), one copy for all of them.
    ''' </summary>
    Public MustInherit Class LibraryShared
        Public Shared Property DebugConfig As DebugConfig

        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub
    End Class

    Public NotInheritable Class CommonShared : Inherits LibraryShared
    End Class

End Namespace

Namespace Common6.UI

    Public NotInheritable Class CommonUIShared : Inherits LibraryShared
    End Class

    Public NotInheritable Class HelperWpf

        ''' <summary>
        ''' Makes the culture (e.g. "en-GB") the default of this and every new thread, so texts and
        ''' dates follow it. A blank or unknown code leaves the culture as it is.
        ''' </summary>
        Public Shared Sub SetApplicationDefaultCulture(cultureCode As String)
            If String.IsNullOrWhiteSpace(cultureCode) Then Exit Sub
            Dim culture As CultureInfo
            Try
                culture = CultureInfo.GetCultureInfo(cultureCode)
            Catch ex As CultureNotFoundException
                Exit Sub
            End Try
            CultureInfo.DefaultThreadCurrentCulture = culture
            CultureInfo.DefaultThreadCurrentUICulture = culture
            Thread.CurrentThread.CurrentCulture = culture
            Thread.CurrentThread.CurrentUICulture = culture
        End Sub
    End Class

    ''' <summary>
    ''' Runs work for the user interface. A console has no UI thread to marshal to, so the work
    ''' runs at once, serialised so that two callers never write to the console together.
    ''' </summary>
    Public NotInheritable Class DispatchService
        Private Shared ReadOnly _Lock As New Object

        Public Shared Sub Invoke(action As Action)
            SyncLock _Lock
                action()
            End SyncLock
        End Sub
    End Class

End Namespace
