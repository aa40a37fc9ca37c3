''' <summary>
''' The instruments: the kinds of document that are recorded.
''' </summary>
Public Class InstrumentProcessor

    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' Takes the connection string from the SERVICES_CONNECTION_STRING environment variable.
    ''' </summary>
    Public Sub New()
        Me.New(Environment.GetEnvironmentVariable("SERVICES_CONNECTION_STRING"))
    End Sub

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    Public Function GetInstrumentsForSelection(criteria As InstrumentCriteria) As List(Of StandardComboBoxItem)
        ' Returns only active instruments, sorted by name; nothing in criteria changes the result.
        Return Db.Query(Of StandardComboBoxItem)(_connectionString, "SELECT id, name FROM instruments WHERE is_active ORDER BY name")
    End Function

End Class
