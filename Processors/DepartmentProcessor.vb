''' <summary>
''' Reads and maintains departments and their per-instrument fee options, always through Db with the
''' connection string fixed at construction. Document numbering lives in
''' next_available_document_number: a new department starts at the entity's value,
''' IncrementDepartmentNextAvailableDocumentNumber adds one, and
''' ResetNextAvailableDocumentNumberForApplicableDepartments puts flagged departments back to 1.
''' Saving and deleting report faults as ValidationItem lists, empty on success, instead of
''' throwing. Each call opens its own connection, so a validation check and the write that follows
''' are separate statements.
''' </summary>
Public Class DepartmentProcessor

    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' Takes the connection string from the SERVICES_CONNECTION_STRING environment variable; an
    ''' unset variable is passed on as Nothing.
    ''' </summary>
    Public Sub New()
        Me.New(Environment.GetEnvironmentVariable("SERVICES_CONNECTION_STRING"))
    End Sub

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    ''' <summary>
    ''' Refuses while any document belongs to the department. For example, 3 documents give one
    ''' ValidationItem quoting 3, and nothing is deleted.
    ''' </summary>
    Public Function DeleteDepartmentAlongWithOptions(departmentId As Integer) As List(Of ValidationItem)
        ' count(*) comes back as a Long, which CInt narrows.
        Dim documentCount = CInt(Db.Scalar(_connectionString, "SELECT count(*) FROM documents WHERE department_id = $1", departmentId))
        If documentCount > 0 Then
            Return New List(Of ValidationItem) From {New ValidationItem With {.Message = $"The department cannot be deleted: {documentCount} recorded documents belong to it."}}
        End If
        Db.Execute(_connectionString, "DELETE FROM departments WHERE id = $1", departmentId)
        Return New List(Of ValidationItem)
    End Function

    Public Function GetDepartment(departmentId As Integer) As Department
        Return Db.Query(Of Department)(_connectionString, "SELECT * FROM departments WHERE id = $1", departmentId).FirstOrDefault()
    End Function

    Public Function GetDepartmentsList() As List(Of DepartmentListItem)
        Return Db.Query(Of DepartmentListItem)(_connectionString, "SELECT id, name FROM departments ORDER BY name")
    End Function

    Public Function GetDepartmentName(departmentId As Integer) As String
        ' Scalar gives Nothing when no department has the id, and the Object result is converted
        ' to String on return.
        Return Db.Scalar(_connectionString, "SELECT name FROM departments WHERE id = $1", departmentId)
    End Function

    Public Function GetDepartmentsThatResetIncrementalAnnually() As List(Of String)
        Return Db.Values(Of String)(_connectionString, "SELECT name FROM departments WHERE reset_incremental_annually ORDER BY name")
    End Function

    Public Function GetFeeStructureForDepartmentAndInstrument(departmentId As Integer, instrumentId As Integer) As FeeStructure
        Return Db.Query(Of FeeStructure)(_connectionString, "SELECT recording_fee, additional_page_fee FROM department_options WHERE department_id = $1 AND instrument_id = $2", departmentId, instrumentId).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Touches only departments flagged to reset annually; nothing here checks the date, so the
    ''' caller decides when it runs.
    ''' </summary>
    Public Sub ResetNextAvailableDocumentNumberForApplicableDepartments()
        Db.Execute(_connectionString, "UPDATE departments SET next_available_document_number = 1 WHERE reset_incremental_annually")
    End Sub

    ''' <summary>
    ''' A DataTable with a row per department: whether it records the instrument, and its fees for it.
    ''' </summary>
    Public Function GetDepartmentsForEditInstrumentFormGrid(instrumentID As Integer) As Object
        ' The LEFT JOIN keeps every department. Records is true only where an option row exists
        ' for the instrument, and missing fees show as 0. The quoted aliases keep their mixed case
        ' as column names.
        Return Db.Table(_connectionString, "SELECT d.id AS ""DepartmentId"", d.name AS ""Department"", o.instrument_id IS NOT NULL AS ""Records"", " &
            "coalesce(o.recording_fee, 0) AS ""RecordingFee"", coalesce(o.additional_page_fee, 0) AS ""AdditionalPageFee"" " &
            "FROM departments d LEFT JOIN department_options o ON o.department_id = d.id AND o.instrument_id = $1 ORDER BY d.name", instrumentID)
    End Function

    Public Function GetDepartmentsForSelection(criteria As DepartmentCriteria) As List(Of StandardComboBoxItem)
        ' A Nothing UserId binds NULL and returns every department; the ::integer cast gives the
        ' untyped NULL parameter a type.
        Return Db.Query(Of StandardComboBoxItem)(_connectionString, "SELECT id, name FROM departments " &
            "WHERE $1::integer IS NULL OR id IN (SELECT department_id FROM user_departments WHERE user_id = $1) ORDER BY name", criteria.UserId)
    End Function

    ''' <summary>
    ''' Inserts the department (setting its new id) or updates it. With doValidation, a department
    ''' with faults is not saved and a ValidationItem is returned for each fault.
    ''' </summary>
    Public Function SaveDepartment(department As Department, doValidation As Boolean) As List(Of ValidationItem)
        Dim faults = New List(Of String)
        If doValidation Then
            ' The uniqueness check runs only for a non-blank name and excludes the department's
            ' own id, so keeping its current name passes; a new department with Id 0 is compared
            ' against all of them.
            If String.IsNullOrWhiteSpace(department.Name) Then
                faults.Add("A name is required.")
            ElseIf Db.Scalar(_connectionString, "SELECT EXISTS (SELECT 1 FROM departments WHERE name = $1 AND id <> $2)", department.Name, department.Id) Then
                faults.Add($"Another department is named {department.Name}.")
            End If
            If department.NextAvailableDocumentNumber < 1 Then faults.Add("The next available document number must be at least 1.")
        End If
        ' Without doValidation the list stays empty and the department is always written.
        If faults.Count = 0 Then
            ' Id 0 marks a new department; the id from RETURNING is written back onto the entity.
            If department.Id = 0 Then
                department.Id = Db.Scalar(_connectionString, "INSERT INTO departments (name, next_available_document_number, reset_incremental_annually) VALUES ($1, $2, $3) RETURNING id",
                    department.Name, department.NextAvailableDocumentNumber, department.ResetIncrementalAnnually)
            Else
                Db.Execute(_connectionString, "UPDATE departments SET name = $1, next_available_document_number = $2, reset_incremental_annually = $3 WHERE id = $4",
                    department.Name, department.NextAvailableDocumentNumber, department.ResetIncrementalAnnually, department.Id)
            End If
        End If
        Return faults.Select(Function(message) New ValidationItem With {.Message = message}).ToList()
    End Function

    Public Sub IncrementDepartmentNextAvailableDocumentNumber(departmentId As Integer)
        ' The increment happens in one statement, so the value is read and written by the
        ' database, not by this process.
        Db.Execute(_connectionString, "UPDATE departments SET next_available_document_number = next_available_document_number + 1 WHERE id = $1", departmentId)
    End Sub

End Class
