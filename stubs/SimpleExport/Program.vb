''' <summary>
''' Stand-in for SimpleExport.exe, the export program that SimpleExportService launches on every
''' tick. It exports nothing: it records each start, with its arguments, in the Application log
''' under the source SimpleExport, and ends.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        EventLog.WriteEntry("SimpleExport", "SimpleExport started: " + String.Join(" ", args), EventLogEntryType.Information)
    End Sub

End Module
