Namespace Entities

    Public Class Department
        Public Property Id As Integer
        Public Property Name As String
        ''' <summary>
        ''' Defaults to 1 so a new department numbers from 1; SaveDepartment rejects values below 1
        ''' when validating, and the annual reset sets it back to 1.
        ''' </summary>
        Public Property NextAvailableDocumentNumber As Integer = 1
        Public Property ResetIncrementalAnnually As Boolean
    End Class

    Public Class UserEntity
        Public Property Id As Integer
        Public Property UserName As String
        Public Property DisplayName As String
        Public Property IsActive As Boolean
        Public Property IsPublicPrintingUser As Boolean
    End Class

    ''' <summary>
    ''' ImageProcessor fills Id from the insert; RelativePath and FileName are joined with
    ''' Path.Combine to give a page's print path.
    ''' </summary>
    Public Class ImageEntity
        Public Property Id As Integer
        Public Property DocumentId As Integer
        Public Property PageNumber As Integer
        Public Property ImageTypeId As Integer
        Public Property RelativePath As String
        Public Property FileName As String
        Public Property LastModifiedDate As Date
    End Class

    Public Class ImageTypeEntity
        Public Property Id As Integer
        Public Property Name As String
    End Class

    ''' <summary>
    ''' All lookup lists share the title_lookups table, and TitlesProcessor stores the concrete
    ''' class name as lookup_type, so renaming a subclass hides its existing rows.
    ''' </summary>
    Public MustInherit Class TitleLookupEntity
        Implements ITitleLookup
        Public Property Id As Integer Implements ITitleLookup.Id
        Public Property Code As String Implements ITitleLookup.Code
        Public Property Description As String Implements ITitleLookup.Description
        ''' <summary>
        ''' Defaults to True so a newly added entry appears in the selection lists, which show only
        ''' active rows.
        ''' </summary>
        Public Property IsActive As Boolean = True Implements ITitleLookup.IsActive
    End Class

    Public Class TitleBrandEntity
        Inherits TitleLookupEntity
    End Class

    Public Class TitleMakeEntity
        Inherits TitleLookupEntity
    End Class

    Public Class TitleBodyEntity
        Inherits TitleLookupEntity
    End Class

    Public Class ProtectedVinEntity
        Public Property Id As Integer
        Public Property VIN As String
        ''' <summary>
        ''' May be blank when the caller allows it; TitlesProcessor stores Nothing as an empty
        ''' string.
        ''' </summary>
        Public Property Name As String
    End Class

End Namespace
