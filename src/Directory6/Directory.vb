Imports GaldeLio.MyriadDatabaseCore6

Namespace Directory6

    Public NotInheritable Class DirectoryShared : Inherits LibraryShared
    End Class

    ''' <summary>
    ''' Who the application is, as the security database records it.
    ''' </summary>
    Public Class ProductInfo
        Public ReadOnly Property ApplicationName As String

        ''' <summary>Only the name is kept: events are signed with it, and nothing here checks a licence.</summary>
        Public Sub New(licenceKey As String, productCode As String, applicationName As String, productId As Integer)
            Me.ApplicationName = applicationName
        End Sub
    End Class

    Public Enum DirectoryEventStatusEnum
        Unknown = 0
        Success = 1
        Failed = 2
        Identified = 3
    End Enum

    ''' <summary>
    ''' Event types of the security database's event log.
    ''' </summary>
    Public NotInheritable Class DirectoryEventTypeIds
        Public Const ApplicationLoaded As Integer = 1001
        Public Const SystemGeneral As Integer = 2001
    End Class

    ''' <summary>
    ''' Event groups of the security database's event log.
    ''' </summary>
    Public NotInheritable Class DirectoryEventGroupIds
        Public Const General As Integer = 1
        Public Const DatabaseMaintenance As Integer = 1001
    End Class

    ''' <summary>
    ''' One entry of the security database's event log.
    ''' </summary>
    Public Class EventItem
        Public Property EventTypeId As Integer
        Public Property EventGroupId As Integer
        Public Property Description As String
        Public Property Status As DirectoryEventStatusEnum
        Public Property IsSystemEvent As Boolean
        Public Property EventDateUtc As Date = Date.UtcNow

        Public Sub New(eventTypeId As Integer, eventGroupId As Integer, description As String, status As DirectoryEventStatusEnum)
            Me.EventTypeId = eventTypeId
            Me.EventGroupId = eventGroupId
            Me.Description = description
            Me.Status = status
        End Sub
    End Class

    ''' <summary>
    ''' Settings kept in the security database.
    ''' </summary>
    Public Class DirectorySettings
        Public Property StoreReplicationInformation As Boolean
    End Class

    ''' <summary>
    ''' A user of the system and what they may do.
    ''' </summary>
    Public Class MyriadUser
        Public Property Username As String
        ''' <summary>Filled only where users are copied to another security database (see DirectoryDatabase.ReadUsersAsync).</summary>
        Public Property PasswordHash As String
        Public Property MyriadPermissions As New UserPermissions

        Public Class UserPermissions
            Public Property General As New GeneralPermissions
        End Class

        Public Class GeneralPermissions
            Public Property CanSyncRead As Boolean
            Public Property CanSyncWrite As Boolean
        End Class
    End Class

End Namespace
