''' <summary>
''' Answers login and permission questions, each with one EXISTS query run through Db.
''' IsUserAuthorized is true when any role linked to the named user carries the given security key.
''' IsValidUser hashes the password in the database and compares the lowercase hex digest with the
''' lowercased stored hash, so a stored hash in either case matches.
''' </summary>
Public Class SecurityProcessor

    Private ReadOnly _connectionString As String

    Public Sub New()
        Me.New(Environment.GetEnvironmentVariable("SERVICES_CONNECTION_STRING"))
    End Sub

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    Public Function IsUserAuthorized(username As String, securityKey As String) As Boolean
        Return Db.Scalar(_connectionString, "SELECT EXISTS (SELECT 1 FROM users u JOIN user_roles r ON r.user_id = u.id " &
            "JOIN role_security_keys k ON k.role_id = r.role_id WHERE u.user_name = $1 AND k.security_key = $2)", username, securityKey)
    End Function

    ''' <summary>
    ''' True for an active user whose stored password hash is the SHA-256 of the password.
    ''' </summary>
    Public Function IsValidUser(username As String, password As String) As Boolean
        Return Db.Scalar(_connectionString, "SELECT EXISTS (SELECT 1 FROM users WHERE user_name = $1 AND is_active " &
            "AND lower(password_hash) = encode(sha256(convert_to($2, 'UTF8')), 'hex'))", username, password)
    End Function

End Class
