''' <summary>
''' Integration tests of iDocExportService: validation of the filter and folder, an end-to-end
''' export against fresh database rows, and whether log entries appear only when logging is enabled.
''' </summary>
Public Class ExportTests

    Private ReadOnly _export As New iDocExportService()

    <Fact>
    Public Sub ValidationNeedsAFilterAndAnExistingFolder()
        ' A whitespace filter and a missing folder each add one error.
        Assert.Equal(2, _export.PerformInitialExportValidation(" ", "/no/such/folder").Errors.Count)
        Assert.Empty(_export.PerformInitialExportValidation("Deed", Path.GetTempPath()).Errors)
    End Sub

    <Fact>
    Public Sub ExportWritesNewDocumentsOfTheFilteredInstrumentsAndKeepsHistory()
        Dim instrument = Unique("Deed"), customerId = Random.Shared.Next(1, Integer.MaxValue)
        Dim documentId = NewDocument(instrumentId:=NewInstrument(instrument), recordDate:=#1/2/2001#)
        ' This document gets its own new instrument, so the filter must leave it out.
        NewDocument(recordDate:=#1/2/2001#)
        Dim typeId = Sql("INSERT INTO image_types (name) VALUES ($1) RETURNING id", instrument)
        Sql("INSERT INTO images (document_id, page_number, image_type_id, relative_path, file_name) VALUES ($1, 1, $2, 'p', 'a.tif')", documentId, typeId)
        ' The leading "Other" names no instrument, and the space after the comma checks that names
        ' are trimmed.
        Dim criteria = New iDocExportCriteria With {.CustomerId = customerId, .Filter = "Other, " & instrument, .ExportPath = Directory.CreateTempSubdirectory().FullName}
        Assert.False(_export.DoesCustomerHaveiDocSyncHistory(customerId))
        Dim results = _export.DoExport(criteria)
        Assert.Equal(1, results.ExportedCount)
        Assert.EndsWith($"|2001-01-02 00:00:00|{instrument}|p/a.tif", File.ReadAllLines(results.ExportFilePath).Single())
        Assert.True(_export.DoesCustomerHaveiDocSyncHistory(customerId))
        ' The first export stored its time in the history, and the filtered document was recorded
        ' before that time, so the second export finds nothing.
        Assert.Equal(0, _export.DoExport(criteria).ExportedCount)
    End Sub

    <Fact>
    Public Sub LogsAreWrittenOnlyWhenEnabled()
        Dim eventLog = Path.Combine(AppContext.BaseDirectory, "EventLog.txt"), message = Unique("entry")
        _export.PerformInitialExportLogging()
        _export.WriteEventLog(message & "off", EventLogEntryType.Error, False)
        _export.WriteEventLog(message, EventLogEntryType.Error, True)
        _export.WriteToDebugLog(message & "off", False)
        _export.WriteToDebugLog(message, True)
        ' The pattern is anchored at the end of EventLog.txt. The start entry must be directly
        ' followed by the enabled error, which shows the disabled entry was not written between
        ' them.
        Assert.Matches($"Information\tiDoc Export\tiDoc export started.\r?\n.*\tError\tiDoc Export\t{message}\r?\n$", File.ReadAllText(eventLog))
        Assert.EndsWith($" {message}{Environment.NewLine}", File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "iDocExportDebug.log")))
    End Sub

End Class
