Namespace Core

    ''' <summary>
    ''' Argument checks: each throws with the given name when the value fails, and does nothing
    ''' otherwise.
    ''' </summary>
    Public NotInheritable Class Argument

        Public Shared Sub IsNotNull(value As Object, name As String)
            If value Is Nothing Then Throw New ArgumentNullException(name)
        End Sub

        Public Shared Sub IsNotNullOrWhiteSpace(value As String, name As String)
            If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentException("A value is required.", name)
        End Sub

        Public Shared Sub IsNumericAndGreaterThanZero(value As Integer, name As String)
            If value <= 0 Then Throw New ArgumentOutOfRangeException(name, value, "The value must be greater than zero.")
        End Sub

    End Class

End Namespace

Namespace Core.Attributes

    ''' <summary>
    ''' Marks a member that code coverage leaves out, with the reason.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method Or AttributeTargets.Constructor)>
    Public NotInheritable Class ExcludeFromCodeCoverageAttribute
        Inherits Attribute

        Public Sub New(reason As ExcludeFromCodeCoverageReasons)
            Me.Reason = reason
        End Sub

        Public ReadOnly Property Reason As ExcludeFromCodeCoverageReasons

    End Class

End Namespace
