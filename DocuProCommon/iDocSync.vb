Namespace iDocSync

    Public Class iDocExportResults
        Public Property ExportedCount As Integer
        Public Property ExportFilePath As String
        ''' <summary>
        ''' Starts as an empty list, so entries can be added without a null check.
        ''' </summary>
        Public Property Errors As New List(Of String)
    End Class

End Namespace
