''' <summary>
''' Integration tests of TitlesService covering brand and lookup codes, protected VINs, the title
''' event log, title numbering, liens, tag replacement, the titles export file, VIN check info and
''' saved form settings. Each test builds its own titles and documents with TestData. It then checks
''' the service against rows read directly with Sql.
''' </summary>
Public Class TitlesTests

    Private ReadOnly _titles As New TitlesService()

    <Fact>
    Public Sub BrandsValidateSaveActivateAndReportUse()
        Dim brand = New TitleBrandEntity With {.Code = Unique("B"), .Description = "Salvage"}
        Assert.Empty(_titles.AddBrand(brand))
        ' A repeated code with no description is expected to produce two messages.
        Assert.Equal(2, _titles.AddBrand(New TitleBrandEntity With {.Code = brand.Code}).Count)
        ' With True as the second argument, a brand without a description is accepted.
        Assert.Empty(_titles.AddBrand(New TitleBrandEntity With {.Code = Unique("B")}, True))
        brand.Description = "Rebuilt"
        _titles.EditBrand(brand)
        Assert.Equal("Rebuilt", _titles.GetBrands().Single(Function(b) b.Id = brand.Id).Description)
        _titles.ActivateBrands(New List(Of TitleBrandEntity) From {brand}, False)
        ' After deactivation, the code should drop out of the selection list.
        Assert.DoesNotContain(_titles.GetBrandCodesForSelection(True), Function(item) item.Name = brand.Code)
        Sql("INSERT INTO title_brands VALUES ($1, $2)", NewTitle(Unique("T")), brand.Id)
        Assert.True(_titles.IsBrandCodeInUse(brand.Id))
    End Sub

    <Fact>
    Public Sub LookupsAndSearchDropdownsKeepEachKindApart()
        Dim make = New TitleMakeEntity With {.Code = Unique("M"), .Description = "Ford"}
        _titles.AddLookup(make)
        ' A body may reuse a make's code, because each lookup kind keeps its own codes.
        Assert.Empty(_titles.AddLookup(New TitleBodyEntity With {.Code = make.Code, .Description = "Sedan"}))
        make.Description = "Ford Motor"
        _titles.EditLookup(make)
        Assert.IsType(Of TitleMakeEntity)(_titles.GetLookups(GetType(TitleMakeEntity)).Single(Function(l) l.Description = "Ford Motor"))
        Assert.Equal("", _titles.GetMakesForSearchControl(New TitlesSearchDropdownCriteria With {.IncludeBlankFirstEntry = True})(0).Value)
        _titles.ActivateLookUps(New List(Of ITitleLookup) From {make}, False)
        Assert.DoesNotContain(_titles.GetMakesForSearchControl(New TitlesSearchDropdownCriteria()), Function(item) item.Value = make.Code)
        ' Deactivating the make must not hide the body that shares its code.
        Assert.Contains(_titles.GetBodiesForSearchControl(New TitlesSearchDropdownCriteria()), Function(item) item.Value = make.Code)
    End Sub

    <Fact>
    Public Sub ProtectedVinsNeedANameUnlessBlankIsAllowed()
        Dim vin = New ProtectedVinEntity With {.VIN = Unique("V")}
        ' A protected VIN without a name is refused unless True allows a blank one.
        Assert.Throws(Of ArgumentException)(Sub() _titles.AddProtectedVIN(vin))
        _titles.AddProtectedVIN(vin, True)
        vin.Name = "Fleet"
        _titles.EditProtectedVIN(vin)
        Assert.Equal("Fleet", _titles.GetProtectedVINs().Single(Function(v) v.Id = vin.Id).Name)
    End Sub

    <Fact>
    Public Sub EventLogStoresTheEntry()
        Dim titleId = NewTitle(Unique("T"))
        _titles.AddEventLog(New TitleEventLogArgs With {.TitleId = titleId, .UserId = 7, .Message = "Printed"})
        Assert.Equal("7 Printed", CStr(Sql("SELECT user_id || ' ' || message FROM title_event_log WHERE title_id = $1", titleId)))
    End Sub

    <Fact>
    Public Sub TitleNumbersIgnoreTheEditedTitleAndCountOnFromTheHighest()
        Dim number = Unique("T"), titleId = NewTitle(number)
        Assert.True(_titles.DoesTitleNumberExist(number, 0))
        ' Passing the title's own id excludes that title, so editing it does not clash with its
        ' own number; passing 0 excludes nothing.
        Assert.False(_titles.DoesTitleNumberExist(number, titleId))
        ' Inserting a number 40 above the current next number makes it the highest, so the next
        ' number is one more, padded to eight digits. For example, if the next were 1000, 1040 is
        ' inserted and 00001041 is expected.
        Dim highest = CLng(_titles.GetNextTitleNumber(False)) + 40
        NewTitle(highest.ToString())
        Assert.Equal((highest + 1).ToString("D8"), _titles.GetNextTitleNumber(True))
    End Sub

    <Fact>
    Public Sub LiensAreFoundByTitleAndDocumentAndReleased()
        Dim documentId = NewDocument(), titleId = NewTitle(Unique("T"), documentId)
        Sql("INSERT INTO liens (title_id, lien_holder, document_id) VALUES ($1, 'Bank', $2), ($1, 'Old', $2)", titleId, documentId)
        Dim liens = _titles.GetTitlesWithUnreleasedLiensByDocumentID(documentId).Single().Liens
        ' Without a TerminationDocumentId, the release is expected to throw ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Sub() _titles.TerminateAndReleaseLiens(New LienTerminationArguments With {.Liens = liens}))
        ' Only the first lien, Bank, is released, which leaves Old as the single unreleased lien.
        _titles.TerminateAndReleaseLiens(New LienTerminationArguments With {.Liens = liens.Take(1).ToList(), .TerminationDocumentId = documentId})
        Assert.Equal("Bank", _titles.GetLiens(New LienCriteria With {.TitleId = titleId, .IsReleased = True}).Single().LienHolder)
        Assert.Equal("Old", _titles.GetTitlesWithUnreleasedLiensByDocumentID(documentId).Single().Liens.Single().LienHolder)
    End Sub

    <Fact>
    Public Sub LienTagsAreReplaced()
        ' Each bracketed tag is replaced: the amount with a thousands separator and two decimals,
        ' and the date as month/day/year.
        Assert.Equal("Bank: 1,250.50, D-9, 03/04/2024", _titles.ReplaceLienTags("[LienHolder]: [LienAmount], [DocumentNumber], [RecordDate]", "Bank", 1250.5D, "D-9", #3/4/2024#))
    End Sub

    <Fact>
    Public Sub ExportWritesALinePerTitleRecordedInTheRange()
        Dim number = Unique("T"), file = Path.GetTempFileName()
        ' A record late on January 31 must fall inside a range ending 1/31/1990, so the whole last
        ' day counts, while February 1 must not.
        NewTitle(number, NewDocument(recordDate:=#1/31/1990 11:00PM#))
        NewTitle(Unique("T"), NewDocument(recordDate:=#2/1/1990#))
        Dim lines = _titles.ExportTitlesFile(New TitlesExportCriteria With {.FromDate = #1/1/1990#, .ToDate = #1/31/1990#, .FilePath = file})
        ' The fields are title number, VIN, year, make, body, an empty field, the document number
        ' and the record date without its time.
        Assert.Matches($"^{number}\|VIN1\|2003\|HOND\|SD\|\|D\w+\|1990-01-31$", lines.Single())
        Assert.Equal(lines, IO.File.ReadAllLines(file))
    End Sub

    <Fact>
    Public Sub VinCheckInfoCarriesTheStoredReturnCodeAndTitleTypeIsStored()
        Dim titleId = NewTitle(Unique("T"))
        _titles.UpdateVINReturnCode(titleId, VINTelligenceReturnCodes.Invalid)
        _titles.UpdateTitleType(titleId, "Salvage")
        Assert.Equal(VINTelligenceReturnCodes.Invalid, _titles.GetVINtelligenceInfo(titleId).ReturnCode)
        Assert.Equal("Salvage", CStr(Sql("SELECT title_type FROM titles WHERE id = $1", titleId)))
    End Sub

    <Fact>
    Public Sub FormSettingsApplyOnlyWholeNumericPairs()
        Dim userId = NewUser()
        ' The height has no matching width saved, so it is not applied and stays 0, while x and y
        ' form a full pair and are both applied.
        Sql("INSERT INTO user_options VALUES ($1, 'titleEdit_grid_size_height', '600'), ($1, 'titleEdit_grid_location_x', '10'), ($1, 'titleEdit_grid_location_y', '20')", userId)
        Dim settings = _titles.GetTitleEditListFormSettingsInitializationInfo(userId)
        Assert.Equal((0, 10, 20), (settings.FormSizeHeight, settings.FormLocationXCoordinate, settings.FormLocationYCoordinate))
    End Sub

End Class
