Imports Processors
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums

''' <summary>
''' Thin service over SecurityProcessor. Constructing this service never builds a processor. The
''' processor is only created when the first check runs.
''' </summary>
Public Class SecurityService

    ''' <summary>
    ''' Holds the reference to the LazyInitialized SecurityProcessor
    ''' </summary>
    ''' <remarks></remarks>
    Private _securityProcessor As Lazy(Of SecurityProcessor)

    ''' <summary>
    ''' This stays Nothing with the default constructor. It is only read when the lazy factory
    ''' runs, so a blank value selects the processor's own default constructor.
    ''' </summary>
    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' Default Ctor
    ''' </summary>
    ''' <remarks></remarks>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New()
        _InitializeProcessors()
    End Sub

    ''' <summary>
    ''' Ctor use Connection String
    ''' </summary>
    ''' <param name="connectionString">ConnectionString</param>
    ''' <remarks></remarks>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub

    ''' <summary>
    ''' Checks username's authorization
    ''' </summary>
    ''' <param name="username">Username of the user</param>
    ''' <param name="securityKey">SecurityKey for the check provided by key string</param>
    ''' <returns>True if user has authority, false otherwise</returns>
    ''' <remarks></remarks>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function IsUserAuthorized(username As String, securityKey As String) As Boolean
        ' Both arguments are validated before .Value is touched, so a rejected call never
        ' triggers creation of the processor.
        Argument.IsNotNullOrWhiteSpace(username, NameOf(username))
        Argument.IsNotNullOrWhiteSpace(securityKey, NameOf(securityKey))

        Return _securityProcessor.Value.IsUserAuthorized(username, securityKey)
    End Function

    ''' <summary>
    ''' Checks username's validity
    ''' </summary>
    ''' <param name="username">Username of the user</param>
    ''' <param name="password">Password of the user</param>
    ''' <returns>True if user name and password is correct, false otherwise</returns>
    ''' <remarks></remarks>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function IsValidUser(username As String, password As String) As Boolean
        Argument.IsNotNullOrWhiteSpace(username, NameOf(username))
        Argument.IsNotNullOrWhiteSpace(password, NameOf(password))

        Return _securityProcessor.Value.IsValidUser(username, password)
    End Function

    ''' <summary>
    ''' Initializes LazyProcessors
    ''' </summary>
    ''' <remarks></remarks>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Sub _InitializeProcessors()
        ' Lazy(Of T) with only a factory uses ExecutionAndPublication. That means one
        ' processor per service, even across threads. An exception thrown by the factory is
        ' cached and rethrown on every later call.
        _securityProcessor = New Lazy(Of SecurityProcessor)(Function() _LoadSecurityProcessor())
    End Sub

    ''' <summary>
    ''' Creates and returns a new instance of SecurityProcessor
    ''' </summary>
    ''' <returns>Instanciated SecurityProcessor object, uses connection string if set</returns>
    ''' <remarks></remarks>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadSecurityProcessor() As SecurityProcessor
        ' A whitespace-only string counts the same as no connection string.
        Return If(String.IsNullOrWhiteSpace(_connectionString), New SecurityProcessor(), New SecurityProcessor(_connectionString))
    End Function
End Class
