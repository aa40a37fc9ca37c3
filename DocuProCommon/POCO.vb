Namespace POCO

    ''' <summary>
    ''' The processors return one of these per fault; an empty list means the item was saved.
    ''' </summary>
    Public Class ValidationItem
        Public Property Message As String
    End Class

    Public Class DepartmentListItem
        Public Property Id As Integer
        Public Property Name As String
    End Class

    ''' <summary>
    ''' Read from the department_options row for one department and instrument; the processor
    ''' returns Nothing when that pair has no row.
    ''' </summary>
    Public Class FeeStructure
        Public Property RecordingFee As Decimal
        Public Property AdditionalPageFee As Decimal
    End Class

    Public Class UserWithRoles
        Public Property UserId As Integer
        Public Property UserName As String
        Public Property Roles As String()
    End Class

    Public Class EmailAddress
        Public Property Address As String
    End Class

    Public Class ImageInfo
        ''' <summary>
        ''' Filled from a column aliased image_id, which Db matches here because it drops
        ''' underscores and ignores case.
        ''' </summary>
        Public Property ImageId As Integer
        Public Property PageNumber As Integer
        Public Property FileName As String
    End Class

    Public Class PrintImageInfo
        Public Property PageNumber As Integer
        ''' <summary>
        ''' The image's RelativePath combined with its FileName.
        ''' </summary>
        Public Property FilePath As String
    End Class

    ''' <summary>
    ''' Returned by GetImagesByPath for every image whose relative_path equals the given path
    ''' exactly.
    ''' </summary>
    Public Class PathCorrectionImage
        Public Property ImageId As Integer
        Public Property DocumentId As Integer
        Public Property RelativePath As String
        Public Property FileName As String
    End Class

    Public Class Lien
        Public Property Id As Integer
        Public Property TitleId As Integer
        Public Property LienHolder As String
        Public Property Amount As Decimal
        Public Property DocumentId As Integer
        Public Property RecordDate As Date
        ''' <summary>
        ''' TerminateAndReleaseLiens sets IsReleased together with TerminationDocumentId and
        ''' TerminationDate; a NULL column leaves a nullable property as Nothing.
        ''' </summary>
        Public Property IsReleased As Boolean
        Public Property TerminationDocumentId As Integer?
        Public Property TerminationDate As Date?
    End Class

    Public Class TitleLien
        Public Property TitleId As Integer
        Public Property TitleNumber As String
        ''' <summary>
        ''' Filled after the title query by a separate GetLiens call that returns only the title's
        ''' unreleased liens.
        ''' </summary>
        Public Property Liens As List(Of Lien)
    End Class

    Public Class VINtelligenceVINValidationInfo
        Public Property TitleId As Integer
        Public Property VIN As String
        Public Property Year As Integer
        Public Property Make As String
        Public Property Body As String
        ''' <summary>
        ''' Stored as an integer and converted back with Enum.ToObject; a NULL column leaves the
        ''' default, NotChecked.
        ''' </summary>
        Public Property ReturnCode As VINTelligenceReturnCodes
    End Class

End Namespace

Namespace POCO.Lookups

    ''' <summary>
    ''' The blank first entry that selection methods can insert has Id 0 and an empty Name.
    ''' </summary>
    Public Class StandardComboBoxItem
        Public Property Id As Integer
        Public Property Name As String
    End Class

    ''' <summary>
    ''' For title lookups, Value carries the code and Name the description.
    ''' </summary>
    Public Class StringValueComboBoxItem
        Public Property Value As String
        Public Property Name As String
    End Class

End Namespace

Namespace POCO.InitializationInfo

    Public Class EditDepartmentInitializationInfo
        Public Property Department As Department
        Public Property Instruments As List(Of StandardComboBoxItem)
    End Class

    Public Class TitleEditListFormSettingsInitializationInfo
        Public Property FormSizeHeight As Integer
        Public Property FormSizeWidth As Integer
        Public Property FormLocationXCoordinate As Integer
        Public Property FormLocationYCoordinate As Integer
    End Class

End Namespace
