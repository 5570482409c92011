' Provides shared WPF helpers: two Prism commands that open a url through the operating system,
' and a set of IValueConverter classes that bindings use to negate, test, reshape or recolour
' values. The help command first records a metric through an ObjectWatcher held by one shared
' Helpers instance, then opens the url. Each of those steps has its own Try, so a failure in one
' does not block the other. Apart from the Inverse flag on BoolRadioConverter, the converters keep
' no state. Several of them signal failure by returning DependencyProperty.UnsetValue, which makes
' the binding fall back to its FallbackValue.
Imports System.Diagnostics.Tracing
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports Prism.Commands

Public Class Helpers

    ''' <summary>
    ''' Built with isSharedInstance True, so it is the Helpers object whose SharedMetrics is set,
    ''' and ExecuteOpenHelpUrl reports through it.
    ''' </summary>
    Private Shared ReadOnly SharedInstance As New Helpers(True)
    ''' <summary>
    ''' Stays Nothing on instances made with the parameterless constructor or with False.
    ''' </summary>
    Friend SharedMetrics As ObjectWatcher

    Public Sub New()
    End Sub

    Public Sub New(isSharedInstance As Boolean)
        If isSharedInstance Then
            SharedMetrics = New ObjectWatcher(Me, False, False)
        End If
    End Sub

    ''' <summary>
    ''' The url arrives as the command parameter. No CanExecute delegate is given, so the command
    ''' stays enabled.
    ''' </summary>
    Public Shared Property OpenUrlCommand As DelegateCommand(Of String) = New DelegateCommand(Of String)(AddressOf ExecuteOpenUrl)

    Public Shared Sub ExecuteOpenUrl(url As String)
        ' Blank or Nothing urls are ignored. Any exception from starting the process is caught and
        ' dropped, so the caller gets no signal either way.
        If Not String.IsNullOrWhiteSpace(url) Then
            Try
                Process.Start(url)
            Catch ex As Exception
            End Try
        End If
    End Sub


    Public Shared Property OpenHelpUrlCommand As DelegateCommand(Of String) = New DelegateCommand(Of String)(AddressOf ExecuteOpenHelpUrl)

    Public Shared Sub ExecuteOpenHelpUrl(HelpUrl As String)
        If Not String.IsNullOrWhiteSpace(HelpUrl) Then
            Try
                ' Tracking sits in its own Try, so a metrics failure still lets the url open
                ' below.
                SharedInstance.SharedMetrics.TrackEvent("OpenHelpUrl", GetPropertiesFromPairsArray(
                                                     "url", HelpUrl))
            Catch ex As Exception
                'do not pass go, do not worry about tracking this... yet
            End Try
            Try
                Process.Start(HelpUrl)
            Catch ex As Exception
                'do not pass go, do not worry about tracking this... yet
            End Try
        End If
    End Sub

End Class

''' <summary>
''' Negates in both directions, so a round trip returns the original value: 5 becomes -5 and then 5
''' again.
''' </summary>
Public Class NegateIntegerConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Try
            ' CInt rounds halves to even, so 2.5 gives -2 and 3.5 gives -4. Nothing converts to 0,
            ' and text such as "abc" throws and is turned into 0.
            Return 0 - CInt(value)
        Catch ex As Exception
            Return 0
        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Try
            Return 0 - CInt(value)
        Catch ex As Exception
            Return 0
        End Try

    End Function

End Class

Public Class NullableValueConverter
    Implements IValueConverter
    ''' <summary>
    ''' Passes values to the target unchanged; only the write-back direction alters anything.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Empty text becomes Nothing, so the source receives a null rather than an empty string.
        ' Whitespace such as " " is not empty and passes through as is.
        If value Is Nothing OrElse String.IsNullOrEmpty(value.ToString) Then
            Return Nothing
        Else
            Return value
        End If
    End Function
End Class

Public Class NumberHasValueConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' IsNumeric accepts numbers and numeric text, so "0" and 0.0 both give False and "3" gives
        ' True. Nothing or "abc" gives UnsetValue.
        If IsNumeric(value) Then
            If CDbl(value) = 0 Then Return False
            Return True
        Else
            Return DependencyProperty.UnsetValue
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Public Class NumberEqualsValueConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' Both the parameter and the value must be numeric. Comparing them as Double makes "2" and
        ' 2 equal, and a non-numeric parameter or value yields UnsetValue.
        If Not IsNumeric(parameter) Then Return DependencyProperty.UnsetValue
        Dim param = CDbl(parameter)

        If IsNumeric(value) Then
            Return CDbl(value).Equals(param)
        Else
            Return DependencyProperty.UnsetValue
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Checking returns the parameter object itself, for example the string "2" rather than a
        ' number. Any other value writes back 0.
        If value.Equals(True) Then
            Return parameter
        Else
            Return 0
        End If
    End Function
End Class

Public Class ObjectHasValueConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Return value IsNot Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Public Class ObjectIsNothingConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Return value Is Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Public Class StringHasValueConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Any non-string, including Nothing and numbers, counts as having no value, which makes
        ' this the exact opposite of StringIsNullOrWhiteSpaceConverter.
        If TypeOf value Is String Then
            If String.IsNullOrWhiteSpace(CStr(value)) Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

Public Class StringIsNullOrWhiteSpaceConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is String Then
            Return String.IsNullOrWhiteSpace(CStr(value))
        Else
            ' Non-strings count as empty, matching the False that StringHasValueConverter gives
            ' them.
            Return True
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

Public Class EmptyStringToNullConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Blank or whitespace-only text such as "  " becomes Nothing. Other strings and all
        ' non-string values pass through unchanged.
        If TypeOf value Is String Then
            Dim stringValue As String = CStr(value)
            If String.IsNullOrWhiteSpace(stringValue) Then
                Return Nothing
            Else
                Return stringValue
            End If
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Public Class BoolRadioConverter
    Implements IValueConverter

    ''' <summary>
    ''' When True, both directions are flipped.
    ''' </summary>
    Public Property Inverse As Boolean

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing converts to False. With Inverse set, True is shown as False and False as True.
        Dim val = CBool(value)
        Return If(Inverse, Not val, val)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Unchecking returns Nothing rather than a boolean. Checking returns True, or False when
        ' Inverse is set, mirroring Convert.
        If CBool(value) = False Then
            Return Nothing
        Else
            Return Not Inverse
        End If
    End Function
End Class

Public Class UtcToLocalDateTimeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Nothing
        Try
            ' The value goes through its text form, is parsed with the current culture, and is
            ' tagged as UTC before conversion. For a Date, the default text form drops fractions
            ' of a second. Text that cannot be parsed yields UnsetValue.
            Return Date.SpecifyKind(Date.Parse(value.ToString), DateTimeKind.Utc).ToLocalTime
        Catch ex As Exception
            Return DependencyProperty.UnsetValue
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value Is Nothing Then Return Nothing
        Try
            ' Reverse path: the parsed text is tagged Local and converted to UTC, so 14:00 at
            ' UTC+2 becomes 12:00.
            Return Date.SpecifyKind(Date.Parse(value.ToString), DateTimeKind.Local).ToUniversalTime
        Catch ex As Exception
            Return DependencyProperty.UnsetValue
        End Try
    End Function
End Class

<System.Windows.Data.ValueConversion(GetType(Boolean), GetType(Double))>
Public Class BoolToDoubleConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' True gives the parameter as a Double and False gives 0.0. For example, parameter
            ' "24" with True yields 24.0, and a Nothing parameter yields 0.0. Non-numeric
            ' parameter text or non-boolean value text throws and returns UnsetValue.
            Return If(CBool(value), System.Convert.ToDouble(parameter), 0.0R)
        Catch ex As Exception
            Return DependencyProperty.UnsetValue
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

Public Class ColorToSolidColorBrushConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            Return New SolidColorBrush(value)
        End If
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Only a SolidColorBrush yields its Color; anything else, including Nothing, is returned
        ' unchanged.
        Dim brush As SolidColorBrush = TryCast(value, SolidColorBrush)
        If brush IsNot Nothing Then
            Return brush.Color
        End If
        Return value
    End Function
End Class

Public Class ColorToSolidColorBrushWithAlphaConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' Color is a structure, so c is a copy, and changing its alpha leaves the bound colour
            ' untouched.
            Dim c As Color = value
            Dim newAlpha As Double = 0.0
            ' The parameter is an opacity from 0 to 1. Anything unparsable or outside that range
            ' keeps the original alpha.
            If parameter IsNot Nothing AndAlso Double.TryParse(parameter, newAlpha) Then
                If newAlpha >= 0.0 AndAlso newAlpha <= 1.0 Then
                    ' CByte rounds halves to even: 0.5 gives 127.5, which is stored as 128, and
                    ' 1.0 gives 255.
                    c.A = CByte(255 * newAlpha)

                End If
            End If
            Return New SolidColorBrush(c)
        End If

        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim brush As SolidColorBrush = TryCast(value, SolidColorBrush)
        If brush IsNot Nothing Then
            Return brush.Color
        End If
        Return value
    End Function
End Class


Friend Class PrefixValueConverter
    Implements IValueConverter
#Region "IValueConverter Members"

    ''' <summary>
    ''' Truncates the text to the number of characters named by the parameter. "Hello" with "3"
    ''' gives "Hel", and "Hi" with "3" stays "Hi". A non-numeric parameter returns the whole text,
    ''' and blank text gives Nothing.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If String.IsNullOrWhiteSpace(value) Then
            Return Nothing
        Else
            Dim val As String = value.ToString
            Dim prefixLength As Integer
            If Integer.TryParse(parameter.ToString, prefixLength) AndAlso val.Length > prefixLength Then
                Return val.Substring(0, prefixLength)
            Else
                Return val
            End If
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

#End Region 'IValueConverter Members
End Class

Public Class ColorToMonochromeSolidColorBrushConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Color Then
            Const componentCount = 3
            Dim c As Color = value
            ' CInt on the first operand makes the sum an Integer. Adding three Byte values as Byte
            ' could exceed 255, as in 200+100+0 = 300, which averages to 100 here.
            Dim average = (CInt(c.R) + c.G + c.B) / componentCount
            ' CByte rounds the Double average: 255, 255 and 254 sum to 764, giving an average of
            ' 254.67 and a brightness of 255.
            Dim brightess = CByte(average)
            Dim monoChromeColor As Color
            monoChromeColor.R = brightess
            monoChromeColor.G = brightess
            monoChromeColor.B = brightess
            ' Alpha is copied so that transparency survives the grey conversion.
            monoChromeColor.A = c.A
            Dim brush As New SolidColorBrush(monoChromeColor)
            Return brush
        End If
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Grey cannot be turned back into the original colour, so the value passes through
        ' unchanged.
        Return value
    End Function
End Class
