Namespace MyriadDatabaseCore6

    ''' <summary>
    ''' A new MediaItem's ItemType starts at Unknown (0), because that property is given no initial
    ''' value.
    ''' </summary>
    Public Enum MediaItemTypes
        Unknown = 0
        Song = 1
        Link = 2
        Advert = 3
        BasicMediaItem = 4
        VoiceLink = 5
        NewsMedia = 6
    End Enum

    ''' <summary>
    ''' Unknown (0) is what a new MediaItem's ContentExists holds until it is set, so it stays
    ''' distinct from a checked No.
    ''' </summary>
    Public Enum ContentExistsEnum
        Unknown = 0
        Yes = 1
        No = 2
    End Enum

    ''' <summary>
    ''' Flags enum: values combine bitwise, so each new member needs its own power of two, and None
    ''' (0) asks for no extra data.
    ''' </summary>
    <Flags>
    Public Enum MediaItemAdditionalInfoEnum
        None = 0
        ItemAttributes = 1
    End Enum

    Public Class AttributeTypeInfo
        Public Enum AttributesTypeEnum
            Unknown = 0
            Category = 1
            Type = 2
            Gender = 3
            Era = 4
            Characteristic = 5
        End Enum
    End Class

    ''' <summary>
    ''' One attribute of a media item as a station sees it, e.g. its category.
    ''' </summary>
    Public Class ItemAttribute
        Public Property AttributesStationId As Integer
        Public Property AttributeType As AttributeTypeInfo.AttributesTypeEnum
        Public Property Name As String
        Public Property Value As Integer

        ''' <summary>
        ''' With no parameterless constructor, every ItemAttribute must be built with all four
        ''' values.
        ''' </summary>
        Public Sub New(attributesStationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, name As String, value As Integer)
            Me.AttributesStationId = attributesStationId
            Me.AttributeType = attributeType
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' A media item of the library: its data, and where its audio is.
    ''' </summary>
    Public Class MediaItem
        Public Property MediaId As Integer
        Public Property ItemType As MediaItemTypes
        Public Property Title As String = ""
        Public Property Artist As String = ""
        Public Property ExternalReference As String = ""
        Public Property MediaLocation As String = ""
        ''' <summary>
        ''' Not nullable: an unset length reads as TimeSpan.Zero.
        ''' </summary>
        Public Property Length As TimeSpan
        Public Property AddedDateUtc As Date
        Public Property EditedDateUtc As Date
        ''' <summary>
        ''' Nullable, so unlike AddedDateUtc and EditedDateUtc, which start at Date.MinValue, an
        ''' unset value is Nothing.
        ''' </summary>
        Public Property ExpiryDateUtc As Date?
        Public Property ContentExists As ContentExistsEnum
        Public Property ImageFile As String = ""
        Public Property Album As String = ""
        Public Property Description As String = ""
        Public Property DisplayAs As String = ""
        Public Property Year As Integer
        Public Property IsSweeper As Boolean
        Public Property RunStartDateUtc As Date?
        Public Property RunEndDateUtc As Date?
        Public Property HourRestrictions As String = ""
        ''' <summary>The copyright fields by name, e.g. ISRC, Composer, Publisher.</summary>
        Public Property Copyright As New Dictionary(Of String, String)
        Public Property Attributes As New List(Of ItemAttribute)

        ''' <summary>
        ''' For example, MediaId 42 with Artist "A" and Title "T" gives "42: A - T". An empty or
        ''' Nothing Artist fails the &gt; "" test, which gives "42: T".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return $"{MediaId}: {If(Artist > "", Artist & " - ", "")}{Title}"
        End Function
    End Class

End Namespace
