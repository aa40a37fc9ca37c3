' Exposes title, brand, lookup, protected-VIN, lien and VIN-check operations by forwarding each
' call to a TitlesProcessor. It also builds per-user window settings for the title edit list from
' option values read through a UtilitiesProcessor. Both processors sit behind Lazy wrappers
' created by _InitializeProcessors, so neither is constructed until a method first reads its
' Value, and each is then reused for the life of the service instance. The connection string is
' read only at that first access. A null, empty or whitespace string makes the processors use
' their parameterless constructors.
Imports DocuProCommon.Criteria
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.POCO
Imports DocuProCommon.Enums
Imports DocuProCommon.Arguments
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.POCO.InitializationInfo
Imports DocuProCommon.Entities
Imports DocuProCommon.Interfaces
Imports Processors


''' <summary>
''' Service used to interact with Titles database tables
''' </summary>

Public Class TitlesService
    ''' <summary>
    ''' Built by _LoadTitlesProcessor on the first Value read; every titles operation in this class
    ''' goes through this one instance.
    ''' </summary>
    Private _titlesProcessor As Lazy(Of TitlesProcessor)
    ''' <summary>
    ''' Read only by GetTitleEditListFormSettingsInitializationInfo, so a UtilitiesProcessor is
    ''' built only when that method is first called.
    ''' </summary>
    Private _utilitiesProcessor As Lazy(Of UtilitiesProcessor)

    ''' <summary>
    ''' Stays String.Empty under the parameterless constructor, which sends both loaders to the
    ''' parameterless processor constructors.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New()
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New(connectionString As String)
        ' Must be assigned in the constructor because the field is ReadOnly; the Lazy factories
        ' read it later, at the first Value access, not when _InitializeProcessors runs.
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Sub _InitializeProcessors()
        ' A Lazy given only a factory uses its default thread-safe mode, so concurrent first calls
        ' still build a single processor, and an exception from the factory is cached and rethrown
        ' on later Value reads.
        _titlesProcessor = New Lazy(Of TitlesProcessor)(Function() _LoadTitlesProcessor())
        _utilitiesProcessor = New Lazy(Of UtilitiesProcessor)(Function() _LoadUtilitiesProcessor())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadTitlesProcessor() As TitlesProcessor
        ' Example: New TitlesService("   ") makes IsNullOrWhiteSpace return True, so New
        ' TitlesProcessor() is used and the whitespace string is never passed on; New
        ' TitlesService(Nothing) behaves the same way.
        Return If(String.IsNullOrWhiteSpace(_connectionString), New TitlesProcessor(), New TitlesProcessor(_connectionString))
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadUtilitiesProcessor() As UtilitiesProcessor
        Return If(String.IsNullOrWhiteSpace(_connectionString), New UtilitiesProcessor(), New UtilitiesProcessor(_connectionString))
    End Function

    ''' <summary>
    ''' Members from here to GetProtectedVINs forward their arguments unchanged to the titles
    ''' processor and return its result, and the first one called triggers the processor's
    ''' construction.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub ActivateBrands(ids As List(Of TitleBrandEntity), active As Boolean)
        _titlesProcessor.Value.ActivateBrands(ids, active)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub ActivateLookUps(ids As List(Of ITitleLookup), active As Boolean)
        _titlesProcessor.Value.ActivateLookUps(ids, active)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub AddEventLog(args As TitleEventLogArgs)
        _titlesProcessor.Value.AddEventLog(args)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function AddBrand(brand As TitleBrandEntity, Optional allowBlankName As Boolean = False) As List(Of ValidationItem)
        ' allowBlankName defaults to False here and is always passed on explicitly, so callers
        ' that omit it never rely on a default of the processor's own.
        Return _titlesProcessor.Value.AddBrand(brand, allowBlankName)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function AddLookup(lookup As ITitleLookup, Optional allowBlankName As Boolean = False) As List(Of ValidationItem)
        Return _titlesProcessor.Value.AddLookUp(lookup, allowBlankName)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub AddProtectedVIN(VIN As ProtectedVinEntity, Optional allowBlankName As Boolean = False)
        _titlesProcessor.Value.AddProtectedVIN(VIN, allowBlankName)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function DoesTitleNumberExist(titleNumberToCheck As String, titleIdToIgnore As Integer) As Boolean
        Return _titlesProcessor.Value.DoesTitleNumberExist(titleNumberToCheck, titleIdToIgnore)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function EditBrand(brand As TitleBrandEntity, Optional allowBlankName As Boolean = False) As List(Of ValidationItem)
        Return _titlesProcessor.Value.EditBrand(brand, allowBlankName)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function EditLookup(lookup As ITitleLookup, Optional allowBlankName As Boolean = False) As List(Of ValidationItem)
        Return _titlesProcessor.Value.EditLookup(lookup, allowBlankName)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub EditProtectedVIN(VIN As ProtectedVinEntity, Optional allowBlankName As Boolean = False)
        _titlesProcessor.Value.EditProtectedVIN(VIN, allowBlankName)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function ExportTitlesFile(criteria As TitlesExportCriteria) As List(Of String)
        Return _titlesProcessor.Value.ExportTitlesFile(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetBrandCodesForSelection(includeBlankFirstEntry As Boolean) As List(Of StandardComboBoxItem)
        Return _titlesProcessor.Value.GetBrandCodesForSelection(includeBlankFirstEntry)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetBodiesForSearchControl(criteria As TitlesSearchDropdownCriteria) As List(Of StringValueComboBoxItem)
        Return _titlesProcessor.Value.GetBodiesForSearchControl(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetLookups(lookupType As Type) As List(Of ITitleLookup)
        Return _titlesProcessor.Value.GetLookups(lookupType)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetLiens(criteria As LienCriteria) As List(Of Lien)
        ' The null check runs before Value is read, so it sees the criteria before the processor
        ' is built or called.
        Argument.IsNotNull(criteria, NameOf(criteria))
        Return _titlesProcessor.Value.GetLiens(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetMakesForSearchControl(criteria As TitlesSearchDropdownCriteria) As List(Of StringValueComboBoxItem)
        Return _titlesProcessor.Value.GetMakesForSearchControl(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetNextTitleNumber(formatReturnValue As Boolean) As String
        Return _titlesProcessor.Value.GetNextTitleNumber(formatReturnValue)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetTitlesWithUnreleasedLiensByDocumentID(documentId As Integer) As List(Of TitleLien)
        ' The positive-number check on documentId likewise runs before the processor is reached or
        ' constructed.
        Argument.IsNumericAndGreaterThanZero(documentId, NameOf(documentId))

        Return _titlesProcessor.Value.GetTitlesWithUnreleasedLiensByDocumentID(documentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetVINtelligenceInfo(titleID As Integer) As VINtelligenceVINValidationInfo
        Return _titlesProcessor.Value.GetVINtelligenceInfo(titleID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function IsBrandCodeInUse(codeId As Integer) As Boolean
        Return _titlesProcessor.Value.IsBrandCodeInUse(codeId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function ReplaceLienTags(stringToFormat As String, lienHolder As String, lienAmount As Decimal, documentNumber As String, recordDate As Date) As String
        Return _titlesProcessor.Value.ReplaceLienTags(stringToFormat, lienHolder, lienAmount, documentNumber, recordDate)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub TerminateAndReleaseLiens(arguments As LienTerminationArguments)
        ' Order matters: arguments is checked first because the next two checks dereference it; a
        ' Nothing argument reaching them would raise a NullReferenceException instead of going
        ' through Argument.IsNotNull.
        Argument.IsNotNull(arguments, NameOf(arguments))
        Argument.IsNotNull(arguments.Liens, "criteria.Liens")
        Argument.IsNotNull(arguments.TerminationDocumentId, "criteria.TerminationDocumentId")

        _titlesProcessor.Value.TerminateAndReleaseLiens(arguments)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub UpdateVINReturnCode(titleID As Integer, returnCode As VINTelligenceReturnCodes)
        _titlesProcessor.Value.UpdateVINReturnCode(titleID, returnCode)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub UpdateTitleType(titleId As Integer, type As String)
        _titlesProcessor.Value.UpdateTitleType(titleId, type)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetBrands() As List(Of TitleBrandEntity)
        Return _titlesProcessor.Value.GetBrands()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetProtectedVINs() As List(Of ProtectedVinEntity)
        Return _titlesProcessor.Value.GetProtectedVINs()
    End Function

    ''' <summary>
    ''' Not a pass-through: reads four per-user option strings and copies the numeric ones into a
    ''' new settings object.
    ''' </summary>
    Public Function GetTitleEditListFormSettingsInitializationInfo(userID As Integer) As TitleEditListFormSettingsInitializationInfo
        Dim titleEditListFormSettingsInitializationInfo As New TitleEditListFormSettingsInitializationInfo
        ' The option keys are fixed strings, each lookup is scoped to userID, and each is a
        ' separate GetOption call; the first one constructs the utilities processor.
        Dim formHeight As String = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "titleEdit_grid_size_height", .UserId = userID})
        Dim formWidth As String = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "titleEdit_grid_size_width", .UserId = userID})

        Dim formLocationX As String = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "titleEdit_grid_location_x", .UserId = userID})
        Dim formLocationY As String = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "titleEdit_grid_location_y", .UserId = userID})

        ' Size is applied only when both height and width are numeric, so one missing or
        ' non-numeric value leaves both properties at the new object's defaults; an option
        ' returned as Nothing also fails IsNumeric.
        If (IsNumeric(formHeight) AndAlso IsNumeric(formWidth)) Then
            ' CType from a numeric string rounds to the nearest Integer with ties to even: "640.5"
            ' becomes 640 and "640.6" becomes 641; a numeric string beyond Integer range, such as
            ' "3000000000", raises an OverflowException.
            titleEditListFormSettingsInitializationInfo.FormSizeHeight = CType(formHeight, Integer)
            titleEditListFormSettingsInitializationInfo.FormSizeWidth = CType(formWidth, Integer)
        End If

        ' Location follows the same both-or-neither rule, independently of size, so valid
        ' coordinates are still applied when the size options are missing.
        If IsNumeric(formLocationX) AndAlso IsNumeric(formLocationY) Then
            titleEditListFormSettingsInitializationInfo.FormLocationXCoordinate = CType(formLocationX, Integer)
            titleEditListFormSettingsInitializationInfo.FormLocationYCoordinate = CType(formLocationY, Integer)
        End If

        Return titleEditListFormSettingsInitializationInfo
    End Function

End Class
