''' <summary>
''' Integration tests of ImageService: image records in the database, resolution changes on
''' AtalaImage, PDF-to-TIFF conversion through Ghostscript, and annotation export with burning.
''' </summary>
Public Class ImageTests

    Private ReadOnly _images As New ImageService()

    <Fact>
    Public Sub ImageRecordsAreStoredListedInPageOrderAndUpdated()
        Dim documentId = NewDocument(), typeName = Unique("Type")
        Dim typeId = Sql("INSERT INTO image_types (name) VALUES ($1) RETURNING id", typeName)
        Dim second = New ImageEntity With {.DocumentId = documentId, .PageNumber = 2, .ImageTypeId = typeId, .RelativePath = "old", .FileName = "2.tif"}
        _images.AddImageEntity(second)
        ' Page 1 is added after page 2, so the ordered listing shows the service sorts by page
        ' number rather than by insertion order.
        _images.AddImageEntity(New ImageEntity With {.DocumentId = documentId, .PageNumber = 1, .ImageTypeId = typeId, .RelativePath = "old", .FileName = "1.tif"})
        Assert.Equal({1, 2}, _images.GetImagesByDocumentId(documentId).Select(Function(i) i.PageNumber))
        _images.UpdateImageFileAndPath(second.Id, "new", "b.tif")
        ' In page order, index 1 is page 2, the image that was just moved to the folder new.
        Assert.Equal(Path.Combine("new", "b.tif"), _images.GetPrintImageInfosForDocument(documentId)(1).FilePath)
        Assert.Equal(documentId, _images.GetImagesByPath("new").Single(Function(i) i.ImageId = second.Id).DocumentId)
        _images.UpdateLastModifiedDateToNow(documentId, 1)
        Dim first = _images.GetImageEntitiesForDocument(documentId)(0)
        ' Renumbering page 1 to 3 moves that image to index 1 in page order, where its modified
        ' date is checked.
        first.PageNumber = 3
        _images.UpdateImage(first)
        Assert.Equal(Date.Today, _images.GetImageEntitiesForDocument(documentId)(1).LastModifiedDate.Date)
        Assert.Contains(_images.GetImageTypeEntities(), Function(t) t.Name = typeName)
    End Sub

    <Fact>
    Public Sub ChangeResolutionKeepsThePhysicalSize()
        Dim source = New AtalaImage(1700, 2200, 200, 200)
        Dim changed = _images.ChangeResolution(300, 100, source)
        ' The physical size is kept: 1700 px at 200 dpi is 8.5 in, giving 2550 px at 300 dpi, and
        ' 2200 px is 11 in, giving 1100 px at 100 dpi.
        Assert.Equal((2550, 1100, 300.0, 100.0), (changed.Width, changed.Height, changed.DpiX, changed.DpiY))
    End Sub

    <Fact>
    Public Sub ConvertPdfToTiffWritesAPagePerPdfPage()
        Dim folder = Directory.CreateTempSubdirectory().FullName
        File.WriteAllText(Path.Combine(folder, "in.ps"), "showpage showpage showpage")
        ' Three showpage operators produce a three-page PDF to convert.
        Process.Start("gs", {"-q", "-dBATCH", "-dNOPAUSE", "-sDEVICE=pdfwrite", "-sOutputFile=" & Path.Combine(folder, "in.pdf"), Path.Combine(folder, "in.ps")}).WaitForExit()
        _images.ConvertPDFToTiff(Path.Combine(folder, "in.pdf"), Path.Combine(folder, "out.tif"))
        Dim tiff = File.ReadAllBytes(Path.Combine(folder, "out.tif")), pages = 0
        ' Walks the TIFF directory chain. Bytes 4 to 7 hold the first directory offset, and each
        ' directory is a 2-byte entry count, 12-byte entries and a 4-byte next offset. An offset
        ' of 0 ends the chain, so the loop counts one page per directory.
        Dim offset = BitConverter.ToInt32(tiff, 4)
        While offset <> 0
            pages += 1
            offset = BitConverter.ToInt32(tiff, offset + 2 + 12 * BitConverter.ToUInt16(tiff, offset))
        End While
        Assert.Equal(3, pages)
        ' A missing input PDF must make the conversion throw.
        Assert.ThrowsAny(Of Exception)(Sub() _images.ConvertPDFToTiff(Path.Combine(folder, "none.pdf"), Path.Combine(folder, "bad.tif")))
    End Sub

    <Fact>
    Public Sub AnnotationDataIsWrittenInTheChosenFormatAndBurned()
        Dim page = Path.GetTempFileName()
        ' A single annotation line of six tab-separated fields whose text holds a comma and
        ' quotes, to test escaping in each output format.
        File.WriteAllText(page & ".annotations", "Note" & vbTab & "1" & vbTab & "2" & vbTab & "30" & vbTab & "40" & vbTab & "Paid, ""late""")
        _images.WriteAnnotationDataToFile(page, page & ".xml", AnnotationExtractOutputFormats.Xml, page & ".burned")
        Assert.Equal("Paid, ""late""", XElement.Load(page & ".xml").Element("Annotation").Value)
        Assert.True(File.Exists(page & ".burned"))
        _images.WriteAnnotationDataToFile(page, page & ".csv", AnnotationExtractOutputFormats.Csv)
        ' The annotation is expected on the second line. Because its text holds a comma and
        ' quotes, it is quoted and its inner quotes are doubled.
        Assert.Equal("Note,1,2,30,40,""Paid, """"late""""""", File.ReadAllLines(page & ".csv")(1))
    End Sub

End Class
