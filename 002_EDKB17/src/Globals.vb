' Holds the process-wide state that the data and parameter classes share: two connection
' providers, their connection strings, the loaded parameters, and helpers that write messages to
' the Windows event log.
Imports ICSharpCode.SharpZipLib
Imports EDKB17.edokadb
Imports System.IO

Module Globals
    Public conn_edoka As New EDKB17.edokadb.clsConnectionProvider
    Public conn_journale As New EDKB17.edokadb.clsConnectionProvider
    Public sConnectionString_edoka As String
    Public sConnectionString_journale As String
    Public oread As StreamReader
    Public params As New ClsParameters
    Dim EVLog As New EventLog("Log_EDKB17")
    ''' <summary>
    ''' Prefixes the message with a 14-digit year-to-second stamp in yyyyMMddHHmmss form and logs it
    ''' as Information.
    ''' </summary>
    Public Sub PrintOut(s As String)
        PrintLog(Format(Now, "yyyyMMddHHmmss") + ": " + s, EventLogEntryType.Information)
    End Sub

    Public Sub PrintLog(message As String, Optional eventmessage As System.Diagnostics.EventLogEntryType = System.Diagnostics.EventLogEntryType.Information)

        If Not EventLog.SourceExists("EDKB17") Then EventLog.CreateEventSource("EDKB17", "EDKB17 Log")
        EVLog.Source = "EDKB17 Log"
        EventLog.WriteEntry(EVLog.Source, message, eventmessage)

    End Sub

End Module
