''' <summary>
''' The processors' data access. Each value in args binds to $1, $2, ... of the SQL in order;
''' Nothing binds as NULL.
''' </summary>
Friend Module Db

    ''' <summary>
    ''' Every helper opens its own connection and closes it on leaving its Using block, so no
    ''' transaction spans two calls.
    ''' </summary>
    Private Function Open(connectionString As String) As NpgsqlConnection
        Dim connection = New NpgsqlConnection(connectionString)
        connection.Open()
        Return connection
    End Function

    Private Function Command(connection As NpgsqlConnection, sql As String, args() As Object) As NpgsqlCommand
        Dim cmd = New NpgsqlCommand(sql, connection)
        For Each arg In args
            ' The parameters carry no names, so the Nth value binds to $N; Nothing becomes DBNull,
            ' and the database type is inferred from the value, so an Integer array can fill
            ' ANY($2).
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = If(arg, DBNull.Value)})
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' Fills one T per row: each column sets the property of the same name, compared without
    ''' underscores or case; a NULL leaves the property as it is.
    ''' </summary>
    Public Function Query(Of T As New)(connectionString As String, sql As String, ParamArray args() As Object) As List(Of T)
        ' Rows are built untyped and then cast, so T must match the constructed type exactly.
        Return Query(GetType(T), connectionString, sql, args).Cast(Of T)().ToList()
    End Function

    Public Function Query(rowType As Type, connectionString As String, sql As String, ParamArray args() As Object) As List(Of Object)
        Dim rows = New List(Of Object)
        Using connection = Open(connectionString), reader = Command(connection, sql, args).ExecuteReader()
            ' Each column name is resolved to a property once, before the rows are read; for
            ' example, the column image_id becomes imageid and matches ImageId. A non-NULL value
            ' in a column with no matching property cannot be set.
            Dim targets = Enumerable.Range(0, reader.FieldCount).Select(
                Function(i) rowType.GetProperty(reader.GetName(i).Replace("_", ""), BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.Instance)).ToArray()
            While reader.Read()
                ' Needs a public parameterless constructor, so the type passed in must be
                ' concrete.
                Dim row = Activator.CreateInstance(rowType)
                For i = 0 To reader.FieldCount - 1
                    If reader.IsDBNull(i) Then Continue For
                    ' Unwraps Nullable(Of T) so the enum test also sees enum types declared as
                    ' nullable.
                    Dim targetType = If(Nullable.GetUnderlyingType(targets(i).PropertyType), targets(i).PropertyType)
                    ' Enum properties receive integer columns converted with Enum.ToObject; every
                    ' other value is assigned as read, so the column type must fit the property
                    ' type.
                    targets(i).SetValue(row, If(targetType.IsEnum, [Enum].ToObject(targetType, reader(i)), reader(i)))
                Next
                rows.Add(row)
            End While
        End Using
        Return rows
    End Function

    Public Function Values(Of T)(connectionString As String, sql As String, ParamArray args() As Object) As List(Of T)
        Dim rows = New List(Of T)
        Using connection = Open(connectionString), reader = Command(connection, sql, args).ExecuteReader()
            While reader.Read()
                ' Reads only the first column of each row.
                rows.Add(reader.GetFieldValue(Of T)(0))
            End While
        End Using
        Return rows
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when there are no rows; callers
    ''' convert the result with CInt or CLng or use it as a Boolean.
    ''' </summary>
    Public Function Scalar(connectionString As String, sql As String, ParamArray args() As Object) As Object
        Using connection = Open(connectionString)
            Return Command(connection, sql, args).ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Returns the number of rows the statement affected.
    ''' </summary>
    Public Function Execute(connectionString As String, sql As String, ParamArray args() As Object) As Integer
        Using connection = Open(connectionString)
            Return Command(connection, sql, args).ExecuteNonQuery()
        End Using
    End Function

    Public Function Table(connectionString As String, sql As String, ParamArray args() As Object) As DataTable
        Dim result = New DataTable()
        Using connection = Open(connectionString), reader = Command(connection, sql, args).ExecuteReader()
            ' Column names in the table come from the SQL, so aliases become the grid's column
            ' names.
            result.Load(reader)
        End Using
        Return result
    End Function

End Module
