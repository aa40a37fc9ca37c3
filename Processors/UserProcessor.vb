''' <summary>
''' Reads and changes user data: the user row, department links, roles, an address book of used
''' email addresses and the email signature. Each method runs one parameterized PostgreSQL statement
''' through Db with the connection string fixed at construction. That string is the only shared
''' state, so the methods can be called in any order.
''' </summary>
Public Class UserProcessor

    Private ReadOnly _connectionString As String

    Public Sub New()
        Me.New(Environment.GetEnvironmentVariable("SERVICES_CONNECTION_STRING"))
    End Sub

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    Public Function IsPublicPrintingUser(userID As Long) As Boolean
        ' EXISTS always yields exactly one boolean row, so an unknown id or a NULL flag gives
        ' False rather than no result.
        Return Db.Scalar(_connectionString, "SELECT EXISTS (SELECT 1 FROM users WHERE id = $1 AND is_public_printing_user)", userID)
    End Function

    Public Function GetUser(userName As String) As UserEntity
        Return Db.Query(Of UserEntity)(_connectionString, "SELECT id, user_name, display_name, is_active, is_public_printing_user FROM users WHERE user_name = $1", userName).FirstOrDefault()
    End Function

    Public Function GetUserDepartments(userId As Integer) As List(Of Integer)
        Return Db.Values(Of Integer)(_connectionString, "SELECT department_id FROM user_departments WHERE user_id = $1 ORDER BY department_id", userId)
    End Function

    Public Function GetUserEmailAddressListing(userID As Integer) As List(Of EmailAddress)
        Return Db.Query(Of EmailAddress)(_connectionString, "SELECT address FROM user_email_addresses WHERE user_id = $1 ORDER BY address", userID)
    End Function

    Public Function GetUsersForSelection(userCriteria As UserCriteria) As List(Of StandardComboBoxItem)
        ' The OR with IncludeInactive switches the filter: True makes the condition hold for every
        ' row, while False keeps only active users.
        Return Db.Query(Of StandardComboBoxItem)(_connectionString, "SELECT id, user_name AS name FROM users WHERE is_active OR $1 ORDER BY user_name", userCriteria.IncludeInactive)
    End Function

    Public Function GetUsersWithRoles() As List(Of UserWithRoles)
        ' The LEFT JOINs keep users who have no roles; for them the aggregate collects a single
        ' NULL, which array_remove drops, leaving an empty array.
        Return Db.Query(Of UserWithRoles)(_connectionString, "SELECT u.id AS user_id, u.user_name, array_remove(array_agg(r.name ORDER BY r.name), NULL) AS roles " &
            "FROM users u LEFT JOIN user_roles ur ON ur.user_id = u.id LEFT JOIN roles r ON r.id = ur.role_id GROUP BY u.id ORDER BY u.user_name")
    End Function

    Public Sub RemoveUserEmailAddress(userId As Integer, emailAddressToRemove As String)
        Db.Execute(_connectionString, "DELETE FROM user_email_addresses WHERE user_id = $1 AND address = $2", userId, emailAddressToRemove)
    End Sub

    Public Sub SaveUserRole(userId As Integer, roleId As Long, hasRole As Boolean)
        ' ON CONFLICT DO NOTHING makes a repeated grant harmless. The INSERT has no column list,
        ' so it relies on user_id coming before role_id in user_roles.
        Db.Execute(_connectionString, If(hasRole, "INSERT INTO user_roles VALUES ($1, $2) ON CONFLICT DO NOTHING", "DELETE FROM user_roles WHERE user_id = $1 AND role_id = $2"), userId, roleId)
    End Sub

    Public Sub UpdateUserEmailAddressList(usedAddresses As List(Of String), userId As Integer)
        ' DISTINCT drops repeats within the list and ON CONFLICT skips addresses already stored:
        ' {b@x, a@x, b@x} adds two rows, and a later {a@x} adds none.
        Db.Execute(_connectionString, "INSERT INTO user_email_addresses SELECT DISTINCT $1, unnest($2::text[]) ON CONFLICT DO NOTHING", userId, usedAddresses.ToArray())
    End Sub

    Public Function GetEmailSignature(userId As Integer) As String
        ' Convert.ToString turns both Nothing and DBNull into an empty string, so a user without a
        ' signature reads as an empty string.
        Return Convert.ToString(Db.Scalar(_connectionString, "SELECT email_signature FROM users WHERE id = $1", userId))
    End Function

    Public Sub SaveEmailSignature(userId As Integer, signature As String)
        Db.Execute(_connectionString, "UPDATE users SET email_signature = $1 WHERE id = $2", signature, userId)
    End Sub

End Class
