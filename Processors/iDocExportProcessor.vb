''' <summary>
''' Exports recorded documents with their page image paths to an index file for a customer,
''' keeps each customer's export history, and writes the export's logs.
''' </summary>
Public Class iDocExportProcessor

    Private Const EventSource As String = "iDoc Export"

    Private ReadOnly _connectionString As String

    Public Sub New()
        Me.New(Environment.GetEnvironmentVariable("SERVICES_CONNECTION_STRING"))
    End Sub

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    Public Function DoesCustomerHaveiDocSyncHistory(customerId As Integer) As Boolean
        Return Db.Scalar(_connectionString, "SELECT EXISTS (SELECT 1 FROM idoc_export_history WHERE customer_id = $1)", customerId)
    End Function

    ''' <summary>
    ''' Exports the documents of the filter's instruments recorded since the customer's last
    ''' export (all of them on the first) into a new index file in criteria.ExportPath, a line
    ''' each: document number|record date|instrument|page image paths separated by ';'.
    ''' </summary>
    Public Function DoExport(criteria As iDocExportCriteria) As iDocExportResults
        Dim results = PerformInitialExportValidation(criteria.Filter, criteria.ExportPath)
        If results.Errors.Count > 0 Then
            WriteEventLog(String.Join(" ", results.Errors), EventLogEntryType.Error, criteria.EnableLogging)
            Return results
        End If
        Dim instruments = criteria.Filter.Split(","c).Select(Function(name) name.Trim()).ToArray()
        Dim exportedAt = Db.Scalar(_connectionString, "SELECT localtimestamp")
        Dim lines = Db.Values(Of String)(_connectionString, "SELECT concat_ws('|', d.document_number, to_char(d.record_date, 'YYYY-MM-DD HH24:MI:SS'), i.name, " &
            "(SELECT string_agg(g.relative_path || '/' || g.file_name, ';' ORDER BY g.page_number) FROM images g WHERE g.document_id = d.id)) " &
            "FROM documents d JOIN instruments i ON i.id = d.instrument_id WHERE i.name = ANY($1) AND d.record_date <= $3 " &
            "AND d.record_date > coalesce((SELECT max(exported_at) FROM idoc_export_history WHERE customer_id = $2), '-infinity') ORDER BY d.record_date, d.id",
            instruments, criteria.CustomerId, exportedAt)
        results.ExportedCount = lines.Count
        results.ExportFilePath = Path.Combine(criteria.ExportPath, $"iDocExport_{criteria.CustomerId}_{exportedAt:yyyyMMddHHmmssfff}.txt")
        File.WriteAllLines(results.ExportFilePath, lines)
        Db.Execute(_connectionString, "INSERT INTO idoc_export_history (customer_id, exported_at, exported_count, export_file_path) VALUES ($1, $2, $3, $4)",
            criteria.CustomerId, exportedAt, lines.Count, results.ExportFilePath)
        WriteEventLog($"Exported {lines.Count} documents to {results.ExportFilePath}", EventLogEntryType.Information, criteria.EnableLogging)
        Return results
    End Function

    Public Sub PerformInitialExportLogging()
        EventLog.WriteEntry(EventSource, "iDoc export started.", EventLogEntryType.Information)
    End Sub

    Public Function PerformInitialExportValidation(filter As String, filePath As String) As iDocExportResults
        Dim results = New iDocExportResults
        If String.IsNullOrWhiteSpace(filter) Then results.Errors.Add("No instruments are named to export.")
        If Not Directory.Exists(filePath) Then results.Errors.Add($"The export folder '{filePath}' does not exist.")
        Return results
    End Function

    ''' <summary>
    ''' Appends the message to iDocExportDebug.log in the program's folder when debugMode.
    ''' </summary>
    Public Sub WriteToDebugLog(message As String, debugMode As Boolean)
        If debugMode Then File.AppendAllText(Path.Combine(AppContext.BaseDirectory, "iDocExportDebug.log"), $"{Date.Now:s} {message}{Environment.NewLine}")
    End Sub

    Public Sub WriteEventLog(message As String, entryType As EventLogEntryType, isLoggingEnabled As Boolean)
        If isLoggingEnabled Then EventLog.WriteEntry(EventSource, message, entryType)
    End Sub

End Class
