Namespace Common6

    ''' <summary>
    ''' What an operation gives back besides its value: why it failed, if it did.
    ''' </summary>
    Public Class OperationResult
        Public Property FailMessage As String
        Public Property Exception As Exception

        Public ReadOnly Property FailOrExceptionMessage As String
            Get
                ' A fail message wins over the exception's message; with neither, the text is "".
                If FailMessage > "" Then Return FailMessage
                Return If(Exception?.Message, "")
            End Get
        End Property

        Public Overridable ReadOnly Property IsSuccess As Boolean
            Get
                ' Success means no failure text at all, so setting FailMessage, or an Exception
                ' with a message, makes this False.
                Return FailOrExceptionMessage = ""
            End Get
        End Property

        Protected Function DescribeResult(value As Object) As String
            ' A success shows its value; a failure shows "Failed: " and the failure text instead.
            If IsSuccess Then Return Convert.ToString(value)
            Return $"Failed: {FailOrExceptionMessage}"
        End Function
    End Class

    Public Class BooleanResult : Inherits OperationResult
        Public Property Result As Boolean

        Public Sub New()
        End Sub

        Public Sub New(result As Boolean)
            Me.Result = result
        End Sub

        Public Sub New(failMessage As String, Optional exception As Exception = Nothing)
            Me.FailMessage = failMessage
            Me.Exception = exception
        End Sub

        Public Overrides ReadOnly Property IsSuccess As Boolean
            Get
                ' Result must also be True, so a result made with New() or New(False) fails even
                ' without a message, and one made with a fail message keeps Result False.
                Return Result AndAlso MyBase.IsSuccess
            End Get
        End Property

        ''' <summary>IsSuccess, under the name that the callers of the log and media results read.</summary>
        Public ReadOnly Property Success As Boolean
            Get
                Return IsSuccess
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' A success always prints "Success", so DescribeResult only runs for failures: a False
            ' Result with no message prints "Failed: " and nothing after it.
            Return If(IsSuccess, "Success", DescribeResult(Result))
        End Function
    End Class

    Public Class StringResult : Inherits OperationResult
        Public Property Result As String

        Public Sub New(Optional result As String = Nothing)
            Me.Result = result
        End Sub

        Public Overrides Function ToString() As String
            Return DescribeResult(Result)
        End Function
    End Class

    Public Class IntegerResult : Inherits OperationResult
        Public Property Result As Integer

        Public Sub New(Optional result As Integer = 0)
            Me.Result = result
        End Sub

        Public Overrides Function ToString() As String
            Return DescribeResult(Result)
        End Function
    End Class

    Public Class ObjectResult(Of T) : Inherits OperationResult
        Public Property Result As T

        ''' <summary>
        ''' With no argument, Result holds Nothing for a reference type or the default value for a
        ''' value type.
        ''' </summary>
        Public Sub New(Optional result As T = Nothing)
            Me.Result = result
        End Sub

        Public Overrides Function ToString() As String
            Return DescribeResult(Result)
        End Function
    End Class

    Public Class EnumResult(Of T As Structure) : Inherits OperationResult
        Public Property Result As T

        Public Sub New(Optional result As T = Nothing)
            ' With no argument, Result holds the structure's default, for an enum the member
            ' numbered 0.
            Me.Result = result
        End Sub

        Public Overrides Function ToString() As String
            Return DescribeResult(Result)
        End Function
    End Class

End Namespace
