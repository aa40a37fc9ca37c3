Namespace Interfaces

    ''' <summary>
    ''' A coded entry of one of the titles' lookup lists; the implementing class names the list.
    ''' </summary>
    Public Interface ITitleLookup
        Property Id As Integer
        Property Code As String
        Property Description As String
        Property IsActive As Boolean
    End Interface

End Namespace
