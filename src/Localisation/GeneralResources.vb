Namespace Localisation.My.Resources

    ''' <summary>
    ''' General console texts, each written from its name.
    ''' </summary>
    Public NotInheritable Class GeneralResources
        ''' <summary>
        ''' This text ends in a space so that a value can follow it directly.
        ''' </summary>
        Public Const ActionColonText As String = "Action: "
        Public Const AvailableProfilesColonText As String = "Available profiles: "
        ''' <summary>
        ''' The Ellipsis in the name stands for the "..." that the text contains.
        ''' </summary>
        Public Const CancelRequestedEllipsisWaitingText As String = "Cancel requested... waiting"
        Public Const DatabaseNameText As String = "database name"
        Public Const DisconnectingFromEventNotificationProviderText As String = "Disconnecting from the event notification provider"
        Public Const FailedExclText As String = "Failed!"
        ''' <summary>
        ''' {0} is filled with String.Format.
        ''' </summary>
        Public Const FileValueCouldNotBeFoundText As String = "File {0} could not be found"
        Public Const FlushingAnyPendingMessagesToMessagingProviderText As String = "Flushing any pending messages to the messaging provider"
        ''' <summary>
        ''' {0} and {1} are filled in order with String.Format.
        ''' </summary>
        Public Const ImportingFileValueIntoValueText As String = "Importing file {0} into {1}"
        ''' <summary>
        ''' This text has three placeholders, filled in order with String.Format.
        ''' </summary>
        Public Const ImportValueIntoValueSummaryText As String = "Import {0} into {1}: {2}"
        Public Const OkText As String = "OK"
        Public Const PressAnyKeyToFinishText As String = "Press any key to finish"
        Public Const ProfileNameText As String = "profile name"
        Public Const SuccessText As String = "Success"
        ''' <summary>
        ''' {0} takes the number of items.
        ''' </summary>
        Public Const UpdatedValueItemsText As String = "Updated {0} items"
    End Class

End Namespace
