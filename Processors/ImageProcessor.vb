''' <summary>
''' Keeps the page records of documents, one images row per page with its relative path and file
''' name, and does image file work: changing resolution, rasterizing PDFs to multi-page TIFF, and
''' extracting or burning annotations. Reads are ordered by page_number, so callers receive pages in
''' sequence. Updates either rewrite a whole record by id or change single columns by id, or by
''' document and page. Every database call goes through Db with the connection string fixed at
''' construction.
''' </summary>
Public Class ImageProcessor

    Private ReadOnly _connectionString As String

    Public Sub New()
        Me.New(Environment.GetEnvironmentVariable("SERVICES_CONNECTION_STRING"))
    End Sub

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    Public Sub AddImageEntity(imageEntityToAdd As ImageEntity)
        With imageEntityToAdd
            ' The new row's id comes back through RETURNING and is stored on the entity passed in.
            .Id = Db.Scalar(_connectionString, "INSERT INTO images (document_id, page_number, image_type_id, relative_path, file_name, last_modified_date) " &
                "VALUES ($1, $2, $3, $4, $5, $6) RETURNING id", .DocumentId, .PageNumber, .ImageTypeId, .RelativePath, .FileName, .LastModifiedDate)
        End With
    End Sub

    ''' <summary>
    ''' A new image at X by Y dots per inch that keeps the page's physical size.
    ''' </summary>
    Public Function ChangeImageResolution(X As Integer, Y As Integer, sourceImage As AtalaImage) As AtalaImage
        ' Pixel size scales with the new resolution to keep inches constant. For example, 1700
        ' pixels at 200 dpi is 8.5 inches, so X = 300 gives 2550 pixels, rounded to the nearest
        ' integer.
        Return New AtalaImage(CInt(Math.Round(sourceImage.Width * X / sourceImage.DpiX)), CInt(Math.Round(sourceImage.Height * Y / sourceImage.DpiY)), X, Y)
    End Function

    Public Sub ConvertPDFToTiff(sourceFilePath As String, outputFilePath As String)
        PdfRasterizer.ToMultiPageTiff(sourceFilePath, outputFilePath, 200)
    End Sub

    Public Function GetImagesByDocumentId(documentId As Integer) As List(Of ImageInfo)
        ' id is aliased image_id so that Db fills ImageInfo.ImageId.
        Return Db.Query(Of ImageInfo)(_connectionString, "SELECT id AS image_id, page_number, file_name FROM images WHERE document_id = $1 ORDER BY page_number", documentId)
    End Function

    Public Function GetImageEntitiesForDocument(documentId As Integer) As List(Of ImageEntity)
        Return Db.Query(Of ImageEntity)(_connectionString, "SELECT * FROM images WHERE document_id = $1 ORDER BY page_number", documentId)
    End Function

    Public Function GetPrintImageInfosForDocument(documentId As Integer) As List(Of PrintImageInfo)
        ' Path.Combine joins RelativePath and FileName; if FileName is rooted, it alone is used.
        Return GetImageEntitiesForDocument(documentId).Select(Function(image) New PrintImageInfo With {.PageNumber = image.PageNumber, .FilePath = Path.Combine(image.RelativePath, image.FileName)}).ToList()
    End Function

    Public Sub UpdateImage(currentImage As ImageEntity)
        With currentImage
            ' Every column is overwritten by Id, so the entity must be fully loaded before it is
            ' passed in.
            Db.Execute(_connectionString, "UPDATE images SET document_id = $1, page_number = $2, image_type_id = $3, relative_path = $4, file_name = $5, last_modified_date = $6 WHERE id = $7",
                .DocumentId, .PageNumber, .ImageTypeId, .RelativePath, .FileName, .LastModifiedDate, .Id)
        End With
    End Sub

    Public Sub UpdateImageFileAndPath(imageId As Integer, relativePath As String, fileName As String)
        Db.Execute(_connectionString, "UPDATE images SET relative_path = $1, file_name = $2 WHERE id = $3", relativePath, fileName, imageId)
    End Sub

    Public Sub UpdateLastModifiedDateToNow(documentId As Integer, pageNumber As Integer)
        ' Uses the database server's local time without a zone, and selects the page by document
        ' and page number, not by image id.
        Db.Execute(_connectionString, "UPDATE images SET last_modified_date = localtimestamp WHERE document_id = $1 AND page_number = $2", documentId, pageNumber)
    End Sub

    Public Function GetImagesByPath(path As String) As List(Of PathCorrectionImage)
        ' Matches relative_path exactly; images in subfolders are not returned.
        Return Db.Query(Of PathCorrectionImage)(_connectionString, "SELECT id AS image_id, document_id, relative_path, file_name FROM images WHERE relative_path = $1 ORDER BY id", path)
    End Function

    Public Function GetImageTypeEntities() As List(Of ImageTypeEntity)
        Return Db.Query(Of ImageTypeEntity)(_connectionString, "SELECT id, name FROM image_types ORDER BY name")
    End Function

    Public Sub WriteAnnotationDataToFile(sourceFilePath As String, outputFilePath As String, outputFormat As AnnotationExtractOutputFormats, burnedFilePath As String)
        Dim annotations = PageAnnotations.Load(sourceFilePath)
        If outputFormat = AnnotationExtractOutputFormats.Xml Then
            ' VB XML literals build one Annotation element per annotation, with geometry as
            ' attributes and the text as content.
            Dim document = <Annotations><%= From a In annotations Select <Annotation Kind=<%= a.Kind %> Left=<%= a.Left %> Top=<%= a.Top %> Width=<%= a.Width %> Height=<%= a.Height %>><%= a.Text %></Annotation> %></Annotations>
            document.Save(outputFilePath)
        Else
            ' Only Text is quoted, with inner quotes doubled; for example, say "a" is written as
            ' "say ""a""". The other fields are written as they format.
            File.WriteAllLines(outputFilePath, {"Kind,Left,Top,Width,Height,Text"}.Concat(
                annotations.Select(Function(a) $"{a.Kind},{a.Left},{a.Top},{a.Width},{a.Height},""{a.Text.Replace("""", """""")}""")))
        End If
        ' Burning happens only for a non-empty burnedFilePath, after the extract file is written.
        If Not String.IsNullOrEmpty(burnedFilePath) Then PageAnnotations.Burn(sourceFilePath, burnedFilePath)
    End Sub

End Class
