Imports System.ComponentModel
Imports System.Globalization

Namespace Common6

    Public Module CommonMethods

        ''' <summary>
        ''' The value held within minimum..maximum.
        ''' </summary>
        Public Function ToRange(value As Double, minimum As Double, maximum As Double) As Double
            ' Max first lifts the value to minimum, then Min caps it at maximum, e.g. ToRange(12,
            ' 0, 10) gives 10 and ToRange(-3, 0, 10) gives 0; if minimum exceeds maximum, maximum
            ' wins.
            Return Math.Min(Math.Max(value, minimum), maximum)
        End Function

        Public Function IsInRange(value As Double, minimum As Double, maximum As Double) As Boolean
            ' Both bounds are inclusive, so IsInRange(10, 0, 10) is True.
            Return value >= minimum AndAlso value <= maximum
        End Function

        Public Function ToInvariantString(value As Object) As String
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        Public Function IsSuccess(result As OperationResult) As Boolean
            ' A missing result counts as a failure instead of raising an error.
            Return result IsNot Nothing AndAlso result.IsSuccess
        End Function

    End Module

    Public Module EnumFunctions

        ''' <summary>
        ''' The enum value's Description attribute, or its name when it has none.
        ''' </summary>
        Public Function EnumDescription(value As [Enum]) As String
            ' GetField finds nothing for a combined flags value or an undefined number, so those
            ' return what ToString gives.
            Dim field = value.GetType.GetField(value.ToString)
            Dim attribute As DescriptionAttribute = If(field Is Nothing, Nothing, CType(System.Attribute.GetCustomAttribute(field, GetType(DescriptionAttribute)), DescriptionAttribute))
            Return If(attribute?.Description, value.ToString)
        End Function

    End Module

End Namespace
