Namespace Core

    ''' <summary>
    ''' Argument checks: each throws with the given name when the value fails, and does nothing
    ''' otherwise.
    ''' </summary>
    Public NotInheritable Class Argument

        Public Shared Sub IsNotNull(value As Object, name As String)
            If value Is Nothing Then Throw New ArgumentNullException(name)
        End Sub

        ''' <summary>
        ''' A string of only spaces fails as well as Nothing or an empty string, and the exception
        ''' carries no message, only the parameter name.
        ''' </summary>
        Public Shared Sub IsNotNullOrWhiteSpace(value As String, name As String)
            If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentException(Nothing, name)
        End Sub

        ''' <summary>
        ''' Zero fails as well as negative values; because the parameter is a Long, Integer
        ''' arguments widen to it without loss.
        ''' </summary>
        Public Shared Sub IsNumericAndGreaterThanZero(value As Long, name As String)
            If value <= 0 Then Throw New ArgumentOutOfRangeException(name)
        End Sub

    End Class

End Namespace

Namespace Core.Attributes

    ''' <summary>
    ''' Marks code with one of the ExcludeFromCodeCoverageReasons values, which its constructor
    ''' requires and Reason exposes read-only.
    ''' </summary>
    Public NotInheritable Class ExcludeFromCodeCoverageAttribute
        Inherits Attribute

        Public Sub New(reason As ExcludeFromCodeCoverageReasons)
            Me.Reason = reason
        End Sub

        Public ReadOnly Property Reason As ExcludeFromCodeCoverageReasons

    End Class

End Namespace
