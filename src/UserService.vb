' Exposes user lookups, role assignment, email address lists and email signatures by forwarding
' each call to a single UserProcessor held in a Lazy wrapper. The processor is built on the first
' Value access. It uses the constructor's connection string unless that string is null, empty or
' whitespace, in which case the parameterless UserProcessor constructor is used. Some members
' validate their arguments first, and those checks always run before Value is read.
Imports DocuProCommon.Criteria
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Processors

Public Class UserService
    ''' <summary>
    ''' Built once by _LoadUserProcessor on the first Value access and shared by every member of the
    ''' class.
    ''' </summary>
    Private _userProcessor As Lazy(Of UserProcessor)

    ''' <summary>
    ''' Left as String.Empty by the parameterless constructor; New UserService(Nothing) stores
    ''' Nothing, which the loader treats the same as an empty string.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New()
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub

    ''' <summary>
    ''' Checks if user is a Public Printing User
    ''' </summary>
    ''' <param name="userID">ID of the user to check</param>
    ''' <returns>True if user has a Public Printing, false otherwise</returns>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function IsPublicPrintingUser(userID As Long) As Boolean
        Return _userProcessor.Value.IsPublicPrintingUser(userID)
    End Function

    ''' <summary>
    ''' Retrieves user with all its properties
    ''' </summary>
    ''' <param name="userName">User name of the user</param>
    ''' <returns>User Entity</returns>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetUser(userName As String) As UserEntity
        Return _userProcessor.Value.GetUser(userName)
    End Function

    ''' <summary>
    ''' Gets the list of departments to which a user has permission
    ''' </summary>
    ''' <returns>List of Integers</returns>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetUserDepartments(userId As Integer) As List(Of Integer)
        Return _userProcessor.Value.GetUserDepartments(userId)
    End Function

    ''' <summary>
    ''' Returns the list of EmailAddresses for a user
    ''' </summary>
    ''' <remarks></remarks>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetUserEmailAddressListing(userID As Integer) As List(Of EmailAddress)
        Return _userProcessor.Value.GetUserEmailAddressListing(userID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetUsersForSelection(userCriteria As UserCriteria) As List(Of StandardComboBoxItem)
        Argument.IsNotNull(userCriteria, "User Criteira")

        Return _userProcessor.Value.GetUsersForSelection(userCriteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetUsersWithRoles() As List(Of UserWithRoles)
        Return _userProcessor.Value.GetUsersWithRoles()
    End Function

    ''' <summary>
    ''' Removes the given Emailing Address for the User
    ''' </summary>
    ''' <remarks></remarks>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub RemoveUserEmailAddress(userId As Integer, emailAddressToRemove As String)
        _userProcessor.Value.RemoveUserEmailAddress(userId, emailAddressToRemove)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub SaveUserRole(userId As Integer, roleId As Long, hasRole As Boolean)
        ' Both IDs pass through the positive-number check before the processor is touched; roleId
        ' is a Long while userId is an Integer, and hasRole is forwarded unchecked.
        Argument.IsNumericAndGreaterThanZero(userId, NameOf(userId))
        Argument.IsNumericAndGreaterThanZero(roleId, NameOf(roleId))

        _userProcessor.Value.SaveUserRole(userId, roleId, hasRole)
    End Sub

    ''' <summary>
    ''' Validates everything before forwarding: userId must pass the positive-number check and every
    ''' entry the non-blank check, so a list such as {"first", " "} is checked in full before the
    ''' processor is reached.
    ''' </summary>
    Public Sub UpdateUserEmailAddressList(usedAddresses As List(Of String), userId As Integer)
        Argument.IsNumericAndGreaterThanZero(userId, NameOf(userId))
        ' An empty list skips the loop and is forwarded as is; a Nothing list makes For Each throw
        ' a NullReferenceException before the processor is reached.
        For Each emailAddress As String In usedAddresses
            Argument.IsNotNullOrWhiteSpace(emailAddress, NameOf(emailAddress))
        Next
        _userProcessor.Value.UpdateUserEmailAddressList(usedAddresses, userId)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetEmailSignature(userId As Integer) As String
        Return _userProcessor.Value.GetEmailSignature(userId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub SaveEmailSignature(userId As Integer, signature As String)
        _userProcessor.Value.SaveEmailSignature(userId, signature)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Sub _InitializeProcessors()
        ' The lambda reads _connectionString when the processor is first needed, not when this
        ' method runs.
        _userProcessor = New Lazy(Of UserProcessor)(Function() _LoadUserProcessor())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadUserProcessor() As UserProcessor
        ' Example: New UserService("") and New UserService() both end up calling New
        ' UserProcessor().
        Return If(String.IsNullOrWhiteSpace(_connectionString), New UserProcessor(), New UserProcessor(_connectionString))
    End Function

End Class
