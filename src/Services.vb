' Three service classes forward calls to processor objects from the Processors namespace: one for
' iDoc export, one for images and one for departments. Each class keeps an optional connection
' string, fixed in its constructor, and wraps each processor in a Lazy so that no processor is
' built until a method first reads its Value. The loader then picks the processor's parameterless
' constructor or its connection-string constructor, depending on whether the string has any
' non-whitespace text. From then on, that one processor instance handles every later call on the
' same service object. DepartmentService also combines its two processors in one method that
' gathers the data for editing a department.
Imports DocuProCommon
Imports DocuProCommon.Core
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.InitializationInfo
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Criteria

Imports Processors

Imports Atalasoft.Imaging

''' <summary>
''' Wraps one lazily built iDocExportProcessor, and every public member goes through it.
''' </summary>
Public Class iDocExportService

    ''' <summary>
    ''' Assigned only in _InitializeProcessors, which both constructors call, so it is never Nothing
    ''' once construction ends.
    ''' </summary>
    Private _iDocExportProcessor As Lazy(Of iDocExportProcessor)

    ''' <summary>
    ''' Starts as String.Empty and, being ReadOnly, can change only in the constructor. The
    ''' parameterless constructor therefore leaves it empty, which sends the loader down its
    ''' parameterless branch.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.GetterOrSetter)>
    Public Sub New()
        ' Only sets up the Lazy; no processor and no database work happen during construction.
        _InitializeProcessors()
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.GetterOrSetter)>
    Public Sub New(connectionString As String)
        ' The Lazy factory reads this field only on the first access to Value, so the string
        ' stored here is the one the processor receives, even though it is read later.
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.GetterOrSetter)>
    Private Sub _InitializeProcessors()

        ' A Lazy built from a factory delegate defaults to thread-safe execution and publication.
        ' Concurrent first calls therefore create one processor. If the factory throws, that
        ' exception is cached and thrown again on every later access.
        _iDocExportProcessor = New Lazy(Of iDocExportProcessor)(AddressOf _LoadiDocExportProcessor)

    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.GetterOrSetter)>
    Private Function _LoadiDocExportProcessor() As iDocExportProcessor
        ' Nothing, "" and "   " all count as blank and give the parameterless processor.
        ' New(Nothing) therefore behaves the same as New().
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New iDocExportProcessor()
        Else
            Return New iDocExportProcessor(_connectionString)
        End If
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function DoesCustomerHaveiDocSyncHistory(customerId As Integer) As Boolean
        ' The first member call on a new service triggers the loader through Value; later calls
        ' reuse the cached processor.
        Return _iDocExportProcessor.Value.DoesCustomerHaveiDocSyncHistory(customerId)
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function DoExport(criteria As iDocExportCriteria) As iDocSync.iDocExportResults
        ' Writes an entry log line before delegating, passing criteria.EnableLogging as the
        ' logging flag. A Nothing criteria raises a NullReferenceException here, before DoExport
        ' is reached.
        _iDocExportProcessor.Value.WriteEventLog("Entering Service DoExport Function", EventLogEntryType.Information, criteria.EnableLogging)
        Return _iDocExportProcessor.Value.DoExport(criteria)
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Sub PerformInitialExportLogging()
        ' This and the remaining members pass their arguments through unchanged and add no checks
        ' of their own.
        _iDocExportProcessor.Value.PerformInitialExportLogging()
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function PerformInitialExportValidation(filter As String, filePath As String) As iDocSync.iDocExportResults
        Return _iDocExportProcessor.Value.PerformInitialExportValidation(filter, filePath)
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Sub WriteToDebugLog(message As String, debugMode As Boolean)
        _iDocExportProcessor.Value.WriteToDebugLog(message, debugMode)
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Sub WriteEventLog(message As String, entryType As EventLogEntryType, isLoggingEnabled As Boolean)
        _iDocExportProcessor.Value.WriteEventLog(message, entryType, isLoggingEnabled)
    End Sub

End Class

''' <summary>
''' Same lazy single-processor shape as iDocExportService, fronting an ImageProcessor for image
''' records, conversion and annotation output.
''' </summary>
Public Class ImageService

    Private _imageProcessor As Lazy(Of ImageProcessor)

    ''' <summary>
    ''' Empty unless the connection-string constructor sets it, which decides which ImageProcessor
    ''' constructor the loader uses.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.GetterOrSetter)>
    Public Sub New()
        _InitializeProcessors()
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.GetterOrSetter)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.GetterOrSetter)>
    Private Sub _InitializeProcessors()

        ' Deferring creation means a service used only for, say, ConvertPDFToTiff still builds
        ' just this one processor, and only on that first call.
        _imageProcessor = New Lazy(Of ImageProcessor)(AddressOf _LoadImageProcessor)

    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.GetterOrSetter)>
    Private Function _LoadImageProcessor() As ImageProcessor
        ' Same blank test as the export loader: whitespace-only strings fall to the parameterless
        ' ImageProcessor.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New ImageProcessor()
        Else
            Return New ImageProcessor(_connectionString)
        End If
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Sub AddImageEntity(imageEntityToAdd As ImageEntity)
        _imageProcessor.Value.AddImageEntity(imageEntityToAdd)
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function ChangeResolution(X As Integer, Y As Integer, sourceImage As Atalasoft.Imaging.AtalaImage) As Atalasoft.Imaging.AtalaImage
        ' Forwards to ChangeImageResolution, a differently named processor method, passing X, Y
        ' and the AtalaImage in that order. The returned image comes straight from the processor.
        Return _imageProcessor.Value.ChangeImageResolution(X, Y, sourceImage)
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Sub ConvertPDFToTiff(sourceFilePath As String, outputFilePath As String)
        ' File paths go through as given; the service neither checks them nor resolves them.
        _imageProcessor.Value.ConvertPDFToTiff(sourceFilePath, outputFilePath)
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function GetImagesByDocumentId(documentId As Integer) As List(Of ImageInfo)
        Return _imageProcessor.Value.GetImagesByDocumentId(documentId)
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function GetImageEntitiesForDocument(documentId As Integer) As List(Of ImageEntity)
        Return _imageProcessor.Value.GetImageEntitiesForDocument(documentId)
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function GetPrintImageInfosForDocument(documentId As Integer) As List(Of PrintImageInfo)
        Return _imageProcessor.Value.GetPrintImageInfosForDocument(documentId)
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Sub UpdateImage(currentImage As ImageEntity)
        _imageProcessor.Value.UpdateImage(currentImage)
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Sub UpdateImageFileAndPath(imageId As Integer, relativePath As String, fileName As String)
        _imageProcessor.Value.UpdateImageFileAndPath(imageId, relativePath, fileName)
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Sub UpdateLastModifiedDateToNow(documentId As Integer, pageNumber As Integer)
        _imageProcessor.Value.UpdateLastModifiedDateToNow(documentId, pageNumber)
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function GetImagesByPath(path As String) As List(Of PathCorrectionImage)
        ' The path argument is forwarded without normalisation, so any matching is up to the
        ' processor.
        Return _imageProcessor.Value.GetImagesByPath(path)
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function GetImageTypeEntities() As List(Of Entities.ImageTypeEntity)
        Return _imageProcessor.Value.GetImageTypeEntities()
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Sub WriteAnnotationDataToFile(sourceFilePath As String, outputFilePath As String, outputFormat As Enums.AnnotationExtractOutputFormats, Optional burnedFilePath As String = "")
        ' An omitted burnedFilePath reaches the processor as an empty string; the service does not
        ' interpret it.
        _imageProcessor.Value.WriteAnnotationDataToFile(sourceFilePath, outputFilePath, outputFormat, burnedFilePath)
    End Sub

End Class

''' <summary>
''' Holds two independent lazy processors, each built only when a method first needs it. Only
''' GetEditDepartmentInitializationInfo touches the instrument processor.
''' </summary>
Public Class DepartmentService

    Private _departmentProcessor As Lazy(Of DepartmentProcessor)
    Private _instrumentProcessor As Lazy(Of InstrumentProcessor)

    ''' <summary>
    ''' Shared by both loaders, so both processors are built against the same connection string or
    ''' both use their defaults.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.GetterOrSetter)>
    Public Sub New()
        _InitializeProcessors()
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.GetterOrSetter)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.GetterOrSetter)>
    Private Sub _InitializeProcessors()

        _departmentProcessor = New Lazy(Of DepartmentProcessor)(AddressOf _LoadDepartmentProcessor)
        ' Creating this Lazy costs nothing until it is used, so calls that only need departments
        ' never build an InstrumentProcessor.
        _instrumentProcessor = New Lazy(Of InstrumentProcessor)(AddressOf _LoadInstrumentProcessor)

    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.GetterOrSetter)>
    Private Function _LoadDepartmentProcessor() As DepartmentProcessor
        ' Whitespace-only connection strings count as absent here too, giving the parameterless
        ' DepartmentProcessor.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New DepartmentProcessor()
        Else
            Return New DepartmentProcessor(_connectionString)
        End If
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.GetterOrSetter)>
    Private Function _LoadInstrumentProcessor() As InstrumentProcessor
        ' Mirrors the department loader so that both processors follow the same rule for choosing
        ' a connection.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New InstrumentProcessor()
        Else
            Return New InstrumentProcessor(_connectionString)
        End If
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function DeleteDepartmentAlongWithOptions(departmentId As Integer) As List(Of ValidationItem)
        Return _departmentProcessor.Value.DeleteDepartmentAlongWithOptions(departmentId)
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.GetterOrSetter)>
    Public Function GetEditDepartmentInitializationInfo(departmentId As Integer) As EditDepartmentInitializationInfo

        ' Builds the edit payload from two sources, first the department and then the instrument
        ' list. If GetDepartment throws, the instrument processor is never created or called.
        Dim editDepartmentInitializationInfo = New EditDepartmentInitializationInfo()

        editDepartmentInitializationInfo.Department = _departmentProcessor.Value.GetDepartment(departmentId)

        ' Uses a freshly constructed InstrumentCriteria with nothing set here, so the instrument
        ' list does not depend on departmentId.
        editDepartmentInitializationInfo.Instruments = _instrumentProcessor.Value.GetInstrumentsForSelection(New InstrumentCriteria())

        Return editDepartmentInitializationInfo

    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function GetDepartmentsList() As List(Of DepartmentListItem)
        Return _departmentProcessor.Value.GetDepartmentsList()
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function GetDepartmentName(departmentId As Integer) As String
        ' The only argument check in this class runs before the department processor is created or
        ' called. Its second argument is the id rendered as text, for example 42 becomes "42".
        Argument.IsNumericAndGreaterThanZero(departmentId, CStr(departmentId))
        Return _departmentProcessor.Value.GetDepartmentName(departmentId)
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function GetDepartmentsThatResetIncrementalAnnually() As List(Of String)
        Return _departmentProcessor.Value.GetDepartmentsThatResetIncrementalAnnually()
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function GetFeeStructureForDepartmentAndInstrument(departmentId As Integer, instrumentId As Integer) As FeeStructure
        Return _departmentProcessor.Value.GetFeeStructureForDepartmentAndInstrument(departmentId, instrumentId)
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Sub ResetNextAvailableDocumentNumberForApplicableDepartments()
        _departmentProcessor.Value.ResetNextAvailableDocumentNumberForApplicableDepartments()
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function GetDepartmentsForEditInstrumentFormGrid(instrumentID As Integer) As Object
        Return _departmentProcessor.Value.GetDepartmentsForEditInstrumentFormGrid(instrumentID)
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function GetDepartmentsForSelection(criteria As DepartmentCriteria) As List(Of StandardComboBoxItem)
        Return _departmentProcessor.Value.GetDepartmentsForSelection(criteria)
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function GetDepartment(departmentId As Integer) As Department
        Return _departmentProcessor.Value.GetDepartment(departmentId)
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Function SaveDepartment(department As Department, doValidation As Boolean) As List(Of ValidationItem)
        Return _departmentProcessor.Value.SaveDepartment(department, doValidation)
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.ThinLayer)>
    Public Sub IncrementDepartmentNextAvailableDocumentNumber(departmentId As Integer)
        ' Forwards the id with no check at this layer, unlike GetDepartmentName.
        _departmentProcessor.Value.IncrementDepartmentNextAvailableDocumentNumber(departmentId)
    End Sub

End Class
