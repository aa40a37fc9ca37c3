' Stand-in for the Windows event log (System.Diagnostics.EventLog and EventLogEntryType), which
' .NET cannot write on Linux. Each entry is appended, with its type and source, as one line of
' EventLog.txt in the program's folder.
Namespace System.Diagnostics

    Public Enum EventLogEntryType
        [Error]
        Information
    End Enum

    Public NotInheritable Class EventLog

        Public Shared Sub WriteEntry(source As String, message As String, type As EventLogEntryType)
            File.AppendAllText(Path.Combine(AppContext.BaseDirectory, "EventLog.txt"), $"{Date.Now:s}{vbTab}{type}{vbTab}{source}{vbTab}{message}{Environment.NewLine}")
        End Sub

    End Class

End Namespace
