''' <summary>
''' Helpers shared by the tests: the connection string, unique names, and inserts of minimal rows.
''' Each insert returns the new id, so tests can link further rows to it.
''' </summary>
Module TestData

    Public ReadOnly Cs As String = Environment.GetEnvironmentVariable("SERVICES_CONNECTION_STRING")

    Public Function Unique(prefix As String) As String
        ' Ten hex characters of a new GUID make names unlikely to clash across runs.
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    Public Function Sql(text As String, ParamArray args() As Object) As Object
        Return Db.Scalar(Cs, text, args)
    End Function

    Public Function NewUser(Optional active As Boolean = True) As Integer
        ' Stores the SHA-256 of "secret" as uppercase hex; UserTests signs in with that password.
        Dim hash = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes("secret")))
        Return Sql("INSERT INTO users (user_name, password_hash, is_active) VALUES ($1, $2, $3) RETURNING id", Unique("user"), hash, active)
    End Function

    Public Function NewDepartment() As Integer
        Return Sql("INSERT INTO departments (name) VALUES ($1) RETURNING id", Unique("Dept"))
    End Function

    Public Function NewInstrument(Optional name As String = Nothing) As Integer
        Return Sql("INSERT INTO instruments (name) VALUES ($1) RETURNING id", If(name, Unique("Inst")))
    End Function

    Public Function NewDocument(Optional departmentId As Integer = 0, Optional instrumentId As Integer = 0, Optional recordDate As Date? = Nothing) As Integer
        ' A zero id creates a fresh department or instrument, and a missing record date falls back
        ' to the database's localtimestamp.
        Return Sql("INSERT INTO documents (department_id, instrument_id, document_number, record_date) VALUES ($1, $2, $3, coalesce($4, localtimestamp)) RETURNING id",
            If(departmentId = 0, NewDepartment(), departmentId), If(instrumentId = 0, NewInstrument(), instrumentId), Unique("D"), recordDate)
    End Function

    Public Function NewTitle(number As String, Optional documentId As Integer? = Nothing) As Integer
        ' These fixed vehicle fields are what the pattern in the titles export test expects.
        Return Sql("INSERT INTO titles (title_number, vin, year, make, body, document_id) VALUES ($1, 'VIN1', 2003, 'HOND', 'SD', $2) RETURNING id", number, documentId)
    End Function

End Module
