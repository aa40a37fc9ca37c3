' Stand-in for the Atalasoft imaging SDK (namespace Atalasoft.Imaging), a commercial Windows
' library that no registry serves. It holds only what ImageProcessor uses: an image's size and
' resolution, PDF rasterizing handed to Ghostscript (gs), and page annotations kept as plain
' text beside the page image, in "<image file>.annotations", one tab-separated line each:
' kind, left, top, width, height, text. Burning annotations into a page is a plain copy.
Namespace Atalasoft.Imaging

    Public Class AtalaImage

        Public Sub New(width As Integer, height As Integer, dpiX As Double, dpiY As Double)
            Me.Width = width
            Me.Height = height
            Me.DpiX = dpiX
            Me.DpiY = dpiY
        End Sub

        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Height As Integer
        Public ReadOnly Property DpiX As Double
        Public ReadOnly Property DpiY As Double

    End Class

    Public NotInheritable Class PdfRasterizer

        Public Shared Sub ToMultiPageTiff(pdfPath As String, tiffPath As String, dpi As Integer)
            Using gs = Process.Start("gs", {"-q", "-dNOPAUSE", "-dBATCH", "-dSAFER", "-sDEVICE=tiffg4", $"-r{dpi}", $"-sOutputFile={tiffPath}", pdfPath})
                gs.WaitForExit()
                If gs.ExitCode <> 0 Then Throw New InvalidOperationException($"Ghostscript could not convert {pdfPath}.")
            End Using
        End Sub

    End Class

    Public Class PageAnnotation
        Public Property Kind As String
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property Text As String
    End Class

    Public NotInheritable Class PageAnnotations

        Public Shared Function Load(imagePath As String) As List(Of PageAnnotation)
            Dim store = imagePath & ".annotations"
            If Not File.Exists(store) Then Return New List(Of PageAnnotation)
            Return File.ReadAllLines(store).Where(Function(line) line <> "").Select(Function(line) line.Split(vbTab)).Select(
                Function(f) New PageAnnotation With {.Kind = f(0), .Left = f(1), .Top = f(2), .Width = f(3), .Height = f(4), .Text = f(5)}).ToList()
        End Function

        Public Shared Sub Burn(imagePath As String, outputPath As String)
            File.Copy(imagePath, outputPath, True)
        End Sub

    End Class

End Namespace
