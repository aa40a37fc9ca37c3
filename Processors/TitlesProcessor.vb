''' <summary>
''' Maintains vehicle titles and their supporting data: coded lookup lists kept in one title_lookups
''' table and separated by entity class name, protected VINs, liens, an event log, a title number
''' sequence and a delimited export. Lookup adds and edits all go through _SaveLookup, which returns
''' faults rather than throwing, while protected VIN saves throw through Argument. Liens are read
''' through GetLiens, which GetTitlesWithUnreleasedLiensByDocumentID calls once per title, and
''' TerminateAndReleaseLiens releases a batch by id. Each call opens its own connection, so
''' multi-step operations are not atomic.
''' </summary>
Public Class TitlesProcessor

    Private ReadOnly _connectionString As String

    Public Sub New()
        Me.New(Environment.GetEnvironmentVariable("SERVICES_CONNECTION_STRING"))
    End Sub

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    Public Sub ActivateBrands(ids As List(Of TitleBrandEntity), active As Boolean)
        ' Only each brand's Id is read; an empty list matches no rows.
        ActivateLookUps(ids.Cast(Of ITitleLookup)().ToList(), active)
    End Sub

    Public Sub ActivateLookUps(ids As List(Of ITitleLookup), active As Boolean)
        ' The ids are bound as one Integer array for ANY($2), so every listed lookup is set in a
        ' single statement.
        Db.Execute(_connectionString, "UPDATE title_lookups SET is_active = $1 WHERE id = ANY($2)", active, ids.Select(Function(lookup) lookup.Id).ToArray())
    End Sub

    Public Sub AddEventLog(args As TitleEventLogArgs)
        Db.Execute(_connectionString, "INSERT INTO title_event_log (title_id, user_id, message) VALUES ($1, $2, $3)", args.TitleId, args.UserId, args.Message)
    End Sub

    Public Function AddBrand(brand As TitleBrandEntity, allowBlankName As Boolean) As List(Of ValidationItem)
        ' Same as AddLookUp, only typed for brands.
        Return _SaveLookup(brand, allowBlankName, True)
    End Function

    Public Function AddLookUp(lookup As ITitleLookup, allowBlankName As Boolean) As List(Of ValidationItem)
        Return _SaveLookup(lookup, allowBlankName, True)
    End Function

    Public Function EditBrand(brand As TitleBrandEntity, allowBlankName As Boolean) As List(Of ValidationItem)
        Return _SaveLookup(brand, allowBlankName, False)
    End Function

    Public Function EditLookup(lookup As ITitleLookup, allowBlankName As Boolean) As List(Of ValidationItem)
        Return _SaveLookup(lookup, allowBlankName, False)
    End Function

    ''' <summary>
    ''' The code is required and unique in the lookup's list, the description required unless
    ''' allowBlankName. A lookup with faults is not saved; a new one is given its id.
    ''' </summary>
    Private Function _SaveLookup(lookup As ITitleLookup, allowBlankName As Boolean, isNew As Boolean) As List(Of ValidationItem)
        ' The runtime class name, for example TitleBrandEntity, separates the lists, so a code
        ' must be unique within its list but may repeat across lists.
        Dim lookupType = lookup.GetType().Name
        Dim faults = New List(Of String)
        If String.IsNullOrWhiteSpace(lookup.Code) Then
            faults.Add("A code is required.")
        ElseIf Db.Scalar(_connectionString, "SELECT EXISTS (SELECT 1 FROM title_lookups WHERE lookup_type = $1 AND code = $2 AND id <> $3)", lookupType, lookup.Code, lookup.Id) Then
            faults.Add($"The code {lookup.Code} is already in use.")
        End If
        If Not allowBlankName AndAlso String.IsNullOrWhiteSpace(lookup.Description) Then faults.Add("A description is required.")
        If faults.Count = 0 Then
            If isNew Then
                ' The id from RETURNING is written back; a Nothing description is stored as an
                ' empty string.
                lookup.Id = Db.Scalar(_connectionString, "INSERT INTO title_lookups (lookup_type, code, description, is_active) VALUES ($1, $2, $3, $4) RETURNING id",
                    lookupType, lookup.Code, If(lookup.Description, ""), lookup.IsActive)
            Else
                Db.Execute(_connectionString, "UPDATE title_lookups SET code = $1, description = $2, is_active = $3 WHERE id = $4",
                    lookup.Code, If(lookup.Description, ""), lookup.IsActive, lookup.Id)
            End If
        End If
        Return faults.Select(Function(message) New ValidationItem With {.Message = message}).ToList()
    End Function

    Public Sub AddProtectedVIN(VIN As ProtectedVinEntity, allowBlankName As Boolean)
        ' Throws ArgumentException naming Name when the name is blank and blanks are not allowed;
        ' the VIN itself is not checked here.
        If Not allowBlankName Then Argument.IsNotNullOrWhiteSpace(VIN.Name, NameOf(VIN.Name))
        VIN.Id = Db.Scalar(_connectionString, "INSERT INTO protected_vins (vin, name) VALUES ($1, $2) RETURNING id", VIN.VIN, If(VIN.Name, ""))
    End Sub

    Public Sub EditProtectedVIN(VIN As ProtectedVinEntity, allowBlankName As Boolean)
        If Not allowBlankName Then Argument.IsNotNullOrWhiteSpace(VIN.Name, NameOf(VIN.Name))
        Db.Execute(_connectionString, "UPDATE protected_vins SET vin = $1, name = $2 WHERE id = $3", VIN.VIN, If(VIN.Name, ""), VIN.Id)
    End Sub

    Public Function DoesTitleNumberExist(titleNumberToCheck As String, titleIdToIgnore As Integer) As Boolean
        ' titleIdToIgnore lets a title keep its own number; passing 0 checks against every title.
        Return Db.Scalar(_connectionString, "SELECT EXISTS (SELECT 1 FROM titles WHERE title_number = $1 AND id <> $2)", titleNumberToCheck, titleIdToIgnore)
    End Function

    ''' <summary>
    ''' Writes a line per title whose recorded document's record date is in the criteria's range
    ''' (both days included) to criteria.FilePath, and returns the lines. The fields, separated by
    ''' '|': title number, VIN, year, make, body, title type, document number, record date.
    ''' </summary>
    Public Function ExportTitlesFile(criteria As TitlesExportCriteria) As List(Of String)
        ' The ::date casts drop the time of day, so anything recorded on ToDate's day is included.
        ' concat_ws skips NULL values rather than leaving an empty field, so such a line has fewer
        ' fields.
        Dim lines = Db.Values(Of String)(_connectionString, "SELECT concat_ws('|', t.title_number, t.vin, t.year, t.make, t.body, t.title_type, d.document_number, to_char(d.record_date, 'YYYY-MM-DD')) " &
            "FROM titles t JOIN documents d ON d.id = t.document_id WHERE d.record_date::date BETWEEN $1::date AND $2::date ORDER BY d.record_date, t.title_number", criteria.FromDate, criteria.ToDate)
        ' Overwrites any existing file and is written before the lines are returned.
        File.WriteAllLines(criteria.FilePath, lines)
        Return lines
    End Function

    Public Function GetBrandCodesForSelection(includeBlankFirstEntry As Boolean) As List(Of StandardComboBoxItem)
        ' NameOf gives the same class name that _SaveLookup stores, so the filter matches saved
        ' brands; Name carries the code, not the description.
        Dim items = Db.Query(Of StandardComboBoxItem)(_connectionString, "SELECT id, code AS name FROM title_lookups WHERE lookup_type = $1 AND is_active ORDER BY code", NameOf(TitleBrandEntity))
        If includeBlankFirstEntry Then items.Insert(0, New StandardComboBoxItem With {.Name = ""})
        Return items
    End Function

    Public Function GetBodiesForSearchControl(criteria As TitlesSearchDropdownCriteria) As List(Of StringValueComboBoxItem)
        Return _GetSearchControlItems(GetType(TitleBodyEntity), criteria)
    End Function

    Public Function GetMakesForSearchControl(criteria As TitlesSearchDropdownCriteria) As List(Of StringValueComboBoxItem)
        Return _GetSearchControlItems(GetType(TitleMakeEntity), criteria)
    End Function

    Private Function _GetSearchControlItems(lookupType As Type, criteria As TitlesSearchDropdownCriteria) As List(Of StringValueComboBoxItem)
        ' Value is the code and Name the description, ordered by description; inactive entries are
        ' left out.
        Dim items = Db.Query(Of StringValueComboBoxItem)(_connectionString, "SELECT code AS value, description AS name FROM title_lookups WHERE lookup_type = $1 AND is_active ORDER BY description", lookupType.Name)
        If criteria.IncludeBlankFirstEntry Then items.Insert(0, New StringValueComboBoxItem With {.Value = "", .Name = ""})
        Return items
    End Function

    Public Function GetLookups(lookupType As Type) As List(Of ITitleLookup)
        ' Includes inactive entries. lookupType must be a concrete ITitleLookup class, because Db
        ' creates one instance per row.
        Return Db.Query(lookupType, _connectionString, "SELECT id, code, description, is_active FROM title_lookups WHERE lookup_type = $1 ORDER BY code", lookupType.Name).Cast(Of ITitleLookup)().ToList()
    End Function

    Public Function GetBrands() As List(Of TitleBrandEntity)
        Return GetLookups(GetType(TitleBrandEntity)).Cast(Of TitleBrandEntity)().ToList()
    End Function

    Public Function IsBrandCodeInUse(codeId As Integer) As Boolean
        ' Checks the title_brands table for the brand's id, not title_lookups.
        Return Db.Scalar(_connectionString, "SELECT EXISTS (SELECT 1 FROM title_brands WHERE brand_id = $1)", codeId)
    End Function

    Public Function GetLiens(criteria As LienCriteria) As List(Of Lien)
        ' Each NULL parameter turns its filter off; the casts give the untyped NULLs a type.
        Return Db.Query(Of Lien)(_connectionString, "SELECT * FROM liens WHERE ($1::integer IS NULL OR title_id = $1) AND ($2::boolean IS NULL OR is_released = $2) ORDER BY id",
            criteria.TitleId, criteria.IsReleased)
    End Function

    ''' <summary>
    ''' One past the highest numeric title number, zero-padded to eight digits when formatReturnValue.
    ''' </summary>
    Public Function GetNextTitleNumber(formatReturnValue As Boolean) As String
        ' Only all-digit title numbers of 1 to 18 digits count, so the cast fits bigint; with
        ' none, the result is 1. Nothing is reserved, only computed.
        Dim nextNumber = CLng(Db.Scalar(_connectionString, "SELECT coalesce(max(title_number::bigint), 0) + 1 FROM titles WHERE title_number ~ '^[0-9]{1,18}$'"))
        ' For example, a highest number of 00000042 gives 43, returned as 00000043 when formatted
        ' and 43 otherwise; D8 pads but never shortens longer numbers.
        Return If(formatReturnValue, nextNumber.ToString("D8"), nextNumber.ToString())
    End Function

    Public Function GetTitlesWithUnreleasedLiensByDocumentID(documentId As Integer) As List(Of TitleLien)
        ' Only titles of the document with at least one unreleased lien are returned, and each
        ' then gets its unreleased liens through one extra query.
        Dim titles = Db.Query(Of TitleLien)(_connectionString, "SELECT id AS title_id, title_number FROM titles WHERE document_id = $1 " &
            "AND id IN (SELECT title_id FROM liens WHERE NOT is_released) ORDER BY title_number", documentId)
        For Each title In titles
            title.Liens = GetLiens(New LienCriteria With {.TitleId = title.TitleId, .IsReleased = False})
        Next
        Return titles
    End Function

    Public Function GetVINtelligenceInfo(titleID As Integer) As VINtelligenceVINValidationInfo
        ' Returns Nothing when no title has the id.
        Return Db.Query(Of VINtelligenceVINValidationInfo)(_connectionString, "SELECT id AS title_id, vin, year, make, body, return_code FROM titles WHERE id = $1", titleID).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Replaces the tags [LienHolder], [LienAmount], [DocumentNumber] and [RecordDate] in the text.
    ''' </summary>
    Public Function ReplaceLienTags(stringToFormat As String, lienHolder As String, lienAmount As Decimal, documentNumber As String, recordDate As Date) As String
        ' Every occurrence of each tag is replaced, matching case. For example, an amount of
        ' 1234.5 becomes 1,234.50, and dates use month/day/year regardless of the current culture.
        Return stringToFormat.Replace("[LienHolder]", lienHolder).Replace("[LienAmount]", lienAmount.ToString("N2", CultureInfo.InvariantCulture)).
            Replace("[DocumentNumber]", documentNumber).Replace("[RecordDate]", recordDate.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture))
    End Function

    Public Sub TerminateAndReleaseLiens(arguments As LienTerminationArguments)
        ' A Nothing TerminationDocumentId is stored as NULL. Liens already released are stamped
        ' again with the new document and the current time.
        Db.Execute(_connectionString, "UPDATE liens SET is_released = TRUE, termination_document_id = $1, termination_date = localtimestamp WHERE id = ANY($2)",
            arguments.TerminationDocumentId, arguments.Liens.Select(Function(lien) lien.Id).ToArray())
    End Sub

    Public Sub UpdateVINReturnCode(titleID As Integer, returnCode As VINTelligenceReturnCodes)
        ' Stored as its integer value, which Db converts back to the enum when reading.
        Db.Execute(_connectionString, "UPDATE titles SET return_code = $1 WHERE id = $2", CInt(returnCode), titleID)
    End Sub

    Public Sub UpdateTitleType(titleId As Integer, type As String)
        Db.Execute(_connectionString, "UPDATE titles SET title_type = $1 WHERE id = $2", type, titleId)
    End Sub

    Public Function GetProtectedVINs() As List(Of ProtectedVinEntity)
        ' Selects every column, so each column in protected_vins must match a property of
        ' ProtectedVinEntity.
        Return Db.Query(Of ProtectedVinEntity)(_connectionString, "SELECT * FROM protected_vins ORDER BY vin")
    End Function

End Class
