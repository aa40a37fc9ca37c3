Namespace Arguments

    ''' <summary>
    ''' TitlesProcessor.AddEventLog stores these three values as one title_event_log row.
    ''' </summary>
    Public Class TitleEventLogArgs
        Public Property TitleId As Integer
        Public Property UserId As Integer
        Public Property Message As String
    End Class

    ''' <summary>
    ''' TerminateAndReleaseLiens reads only each lien's Id from Liens and stores
    ''' TerminationDocumentId on every one of them.
    ''' </summary>
    Public Class LienTerminationArguments
        Public Property Liens As List(Of Lien)
        Public Property TerminationDocumentId As Integer?
    End Class

End Namespace
