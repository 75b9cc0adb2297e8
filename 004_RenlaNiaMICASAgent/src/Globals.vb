''' <summary>
''' Holds the service's name, description, event log source and default port, plus helpers that
''' write errors, information and warnings to the Windows event log under that source. Each helper
''' opens its own EventLog, sets the source, writes one entry and disposes it, so no log state is
''' shared between calls.
''' </summary>
Public Module Globals
    Public Const SERVICENAME As String = "Contoso MICAS Agent Service"
    Public Const SERVICEDESCRIPTION As String = "Contoso OSA3/MICAS Agent Service"
    Public Const EVENTLOG As String = "Sharp MICAS Agent Service"
    Public Const DEFAULT_PORT As Integer = 8080

    Public Sub LogException(ByVal Ex As Exception)
        Using Log As New System.Diagnostics.EventLog
            Log.Source = EVENTLOG

            ' When an inner exception exists, only its text is logged, so the outer exception's
            ' message and stack trace are dropped.
            If Ex.InnerException IsNot Nothing Then
                Log.WriteEntry(Ex.InnerException.ToString, EventLogEntryType.Error)
            Else
                Log.WriteEntry(Ex.ToString, EventLogEntryType.Error)
            End If
        End Using
    End Sub

    Public Sub LogException(ByVal Ex As Exception, ByVal SupplementalInfo As String)
        Using Log As New System.Diagnostics.EventLog
            Log.Source = EVENTLOG

            ' The same inner-exception rule applies, with the supplemental text added on a new
            ' line after the exception text.
            If Ex.InnerException IsNot Nothing Then
                Log.WriteEntry(Ex.InnerException.ToString & vbNewLine & SupplementalInfo, EventLogEntryType.Error)
            Else
                Log.WriteEntry(Ex.ToString & vbNewLine & SupplementalInfo, EventLogEntryType.Error)
            End If
        End Using
    End Sub

    Public Sub LogInformation(ByVal Message As String)
        Using Log As New System.Diagnostics.EventLog
            Log.Source = EVENTLOG

            Log.WriteEntry(Message, EventLogEntryType.Information)
        End Using
    End Sub

    Public Sub LogWarning(ByVal Message As String)
        Using Log As New System.Diagnostics.EventLog
            Log.Source = EVENTLOG

            Log.WriteEntry(Message, EventLogEntryType.Warning)
        End Using
    End Sub
End Module
