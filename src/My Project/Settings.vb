Imports System.Configuration

Namespace My

    ''' <summary>
    ''' The user settings of the program, kept between runs in the user's settings file.
    ''' </summary>
    Friend NotInheritable Class MySettings : Inherits ApplicationSettingsBase

        Private Shared ReadOnly _Default As MySettings = CType(Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default] As MySettings
            Get
                Return _Default
            End Get
        End Property

        ''' <summary>
        ''' The profile that the last run that got past loading its settings used.
        ''' </summary>
        <UserScopedSetting(), DefaultSettingValue("")>
        Public Property LastProfile As String
            Get
                Return CStr(Me(NameOf(LastProfile)))
            End Get
            Set(value As String)
                Me(NameOf(LastProfile)) = value
            End Set
        End Property

        ''' <summary>
        ''' The playout database that the last run that got past choosing one used.
        ''' </summary>
        <UserScopedSetting(), DefaultSettingValue("")>
        Public Property LastDatabase As String
            Get
                Return CStr(Me(NameOf(LastDatabase)))
            End Get
            Set(value As String)
                Me(NameOf(LastDatabase)) = value
            End Set
        End Property

    End Class

    <HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module

End Namespace
