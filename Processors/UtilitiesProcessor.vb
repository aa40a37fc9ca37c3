''' <summary>
''' Per-user option values.
''' </summary>
Public Class UtilitiesProcessor

    Private ReadOnly _connectionString As String

    Public Sub New()
        Me.New(Environment.GetEnvironmentVariable("SERVICES_CONNECTION_STRING"))
    End Sub

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    Public Function GetOption(criteria As OptionCriteria) As String
        ' Convert.ToString yields an empty string both when no row matches and when the stored
        ' value is NULL, so callers cannot tell a missing option from a blank one.
        Return Convert.ToString(Db.Scalar(_connectionString, "SELECT option_value FROM user_options WHERE user_id = $1 AND option_key = $2", criteria.UserId, criteria.OptionKey))
    End Function

End Class
