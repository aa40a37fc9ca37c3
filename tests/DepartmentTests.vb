''' <summary>
''' Integration tests of DepartmentService against the database named by SERVICES_CONNECTION_STRING.
''' Each test creates its own departments, users, instruments and documents through the TestData
''' helpers, whose random name suffixes keep runs from colliding with existing rows. The tests then
''' check the service's reads against rows written directly with Sql.
''' </summary>
Public Class DepartmentTests

    Private ReadOnly _departments As New DepartmentService()

    <Fact>
    Public Sub ListsLookupsAndUserPermissions()
        Dim departmentId = NewDepartment(), userId = NewUser()
        Sql("INSERT INTO user_departments VALUES ($1, $2)", userId, departmentId)
        Dim name = _departments.GetDepartmentName(departmentId)
        Assert.Equal(name, _departments.GetDepartment(departmentId).Name)
        Assert.Contains(_departments.GetDepartmentsList(), Function(d) d.Name = name)
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() _departments.GetDepartmentName(0))
        ' The user was linked to exactly one department above, so the user-filtered selection must
        ' hold just that one.
        Assert.Equal(name, _departments.GetDepartmentsForSelection(New DepartmentCriteria With {.UserId = userId}).Single().Name)
        Assert.Equal({departmentId}, New UserService().GetUserDepartments(userId))
    End Sub

    <Fact>
    Public Sub SaveInsertsUpdatesAndValidates()
        Dim department = New Department With {.Name = Unique("Dept")}
        ' The first save inserts the department and fills in department.Id, which the following
        ' save and lookup rely on to update the same row.
        _departments.SaveDepartment(department, True)
        department.NextAvailableDocumentNumber = 40
        Assert.Empty(_departments.SaveDepartment(department, True))
        Assert.Equal(40, _departments.GetDepartment(department.Id).NextAvailableDocumentNumber)
        Dim copy = New Department With {.Name = department.Name, .NextAvailableDocumentNumber = 0}
        ' A second department that reuses the name with a zero next number is expected to yield
        ' two messages and not be inserted, so its Id stays 0.
        Assert.Equal(2, _departments.SaveDepartment(copy, True).Count)
        Assert.Equal(0, copy.Id)
    End Sub

    <Fact>
    Public Sub DeleteRemovesOptionsButNotWhileDocumentsBelong()
        Dim departmentId = NewDepartment()
        Sql("INSERT INTO department_options (department_id, instrument_id) VALUES ($1, $2)", departmentId, NewInstrument())
        Dim documentId = NewDocument(departmentId)
        ' While a document still points at the department, deletion returns one message and keeps
        ' the department. Once the document is gone, the list is empty and the department is
        ' removed along with its options.
        Assert.Single(_departments.DeleteDepartmentAlongWithOptions(departmentId))
        Sql("DELETE FROM documents WHERE id = $1", documentId)
        Assert.Empty(_departments.DeleteDepartmentAlongWithOptions(departmentId))
        Assert.Null(_departments.GetDepartment(departmentId))
    End Sub

    <Fact>
    Public Sub EditFormHoldsTheDepartmentAndTheActiveInstruments()
        Dim departmentId = NewDepartment(), inactiveId = NewInstrument()
        Sql("UPDATE instruments SET is_active = FALSE WHERE id = $1", inactiveId)
        Dim info = _departments.GetEditDepartmentInitializationInfo(departmentId)
        Assert.Equal(departmentId, info.Department.Id)
        Assert.DoesNotContain(info.Instruments, Function(item) item.Id = inactiveId)
    End Sub

    <Fact>
    Public Sub NumberingIncrementsAndResetsOnlyAnnualDepartments()
        ' Both departments start at the default next number. After one increment each, the reset
        ' should bring the annual one back to 1 and leave the other at 2.
        Dim annual = New Department With {.Name = Unique("Dept"), .ResetIncrementalAnnually = True}, steady = New Department With {.Name = Unique("Dept")}
        _departments.SaveDepartment(annual, False)
        _departments.SaveDepartment(steady, False)
        _departments.IncrementDepartmentNextAvailableDocumentNumber(annual.Id)
        _departments.IncrementDepartmentNextAvailableDocumentNumber(steady.Id)
        Assert.Contains(annual.Name, _departments.GetDepartmentsThatResetIncrementalAnnually())
        _departments.ResetNextAvailableDocumentNumberForApplicableDepartments()
        Assert.Equal(1, _departments.GetDepartment(annual.Id).NextAvailableDocumentNumber)
        Assert.Equal(2, _departments.GetDepartment(steady.Id).NextAvailableDocumentNumber)
    End Sub

    <Fact>
    Public Sub FeesAndTheEditInstrumentGridFollowTheDepartmentsOptions()
        Dim departmentId = NewDepartment(), otherId = NewDepartment(), instrumentId = NewInstrument()
        ' The positional values are department, instrument, 12.5 and 2; the test later reads 12.5
        ' back as the recording fee and 2 as the additional page fee.
        Sql("INSERT INTO department_options VALUES ($1, $2, 12.5, 2)", departmentId, instrumentId)
        Assert.Equal(2D, _departments.GetFeeStructureForDepartmentAndInstrument(departmentId, instrumentId).AdditionalPageFee)
        Assert.Null(_departments.GetFeeStructureForDepartmentAndInstrument(otherId, instrumentId))
        ' The grid holds rows for departments both with and without options for the instrument,
        ' and the Records column tells them apart.
        Dim grid = CType(_departments.GetDepartmentsForEditInstrumentFormGrid(instrumentId), DataTable).Rows.Cast(Of DataRow)()
        Assert.Equal(12.5D, CDec(grid.Single(Function(row) row("DepartmentId") = departmentId AndAlso row("Records"))("RecordingFee")))
        Assert.False(grid.Single(Function(row) row("DepartmentId") = otherId)("Records"))
    End Sub

End Class
