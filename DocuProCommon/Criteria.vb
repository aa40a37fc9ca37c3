Namespace Criteria

    Public Class iDocExportCriteria
        Public Property CustomerId As Integer
        ''' <summary>The names of the instruments to export, comma-separated.</summary>
        Public Property Filter As String
        Public Property ExportPath As String
        Public Property EnableLogging As Boolean
    End Class

    ''' <summary>
    ''' GetInstrumentsForSelection accepts this type, but the type has no properties, so it cannot
    ''' narrow the result.
    ''' </summary>
    Public Class InstrumentCriteria
    End Class

    Public Class DepartmentCriteria
        ''' <summary>When set, only the departments that this user may work in.</summary>
        Public Property UserId As Integer?
    End Class

    Public Class UserCriteria
        Public Property IncludeInactive As Boolean
    End Class

    ''' <summary>
    ''' GetLiens drops the filter for any property left Nothing, so an empty criteria returns every
    ''' lien and IsReleased = False returns only unreleased ones.
    ''' </summary>
    Public Class LienCriteria
        Public Property TitleId As Integer?
        Public Property IsReleased As Boolean?
    End Class

    ''' <summary>
    ''' ExportTitlesFile compares only the date part of record dates, with both ends included, and
    ''' overwrites any file already at FilePath.
    ''' </summary>
    Public Class TitlesExportCriteria
        Public Property FromDate As Date
        Public Property ToDate As Date
        Public Property FilePath As String
    End Class

    Public Class TitlesSearchDropdownCriteria
        ''' <summary>
        ''' When true, the dropdown methods insert an item with an empty value and name at index 0,
        ''' ahead of the sorted entries.
        ''' </summary>
        Public Property IncludeBlankFirstEntry As Boolean
    End Class

    Public Class OptionCriteria
        Public Property OptionKey As String
        Public Property UserId As Integer
    End Class

End Namespace
