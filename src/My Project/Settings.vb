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

        ''' <summary>
        ''' The key vault (and its sign-in) that /AzureStation reads a station's settings from.
        ''' </summary>
        <ApplicationScopedSetting(), DefaultSettingValue("http://127.0.0.1:14340/")>
        Public ReadOnly Property AzureVaultEndPoint As String
            Get
                Return CStr(Me(NameOf(AzureVaultEndPoint)))
            End Get
        End Property

        ''' <summary>
        ''' The tenant, app id and password that this program signs in to the key vault with.
        ''' </summary>
        <ApplicationScopedSetting(), DefaultSettingValue("galdelio-tenant")>
        Public ReadOnly Property AzureTenantId As String
            Get
                Return CStr(Me(NameOf(AzureTenantId)))
            End Get
        End Property

        <ApplicationScopedSetting(), DefaultSettingValue("galdelio-utility")>
        Public ReadOnly Property AzureAppId As String
            Get
                Return CStr(Me(NameOf(AzureAppId)))
            End Get
        End Property

        <ApplicationScopedSetting(), DefaultSettingValue("stand-in")>
        Public ReadOnly Property AzurePassword As String
            Get
                Return CStr(Me(NameOf(AzurePassword)))
            End Get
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
