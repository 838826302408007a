''' <summary>
''' Helpers shared by the providers.
''' </summary>
Friend Module Tools

    ''' <summary>
    ''' Writes the exception's full text, inner exceptions and stack traces included, to the
    ''' system's Application event log as an error.
    ''' </summary>
    Public Sub WriteToApplicationLog(ex As Exception)
        Using log As New EventLog("Application")
            log.Source = "MembershipRolesProfiles"
            log.WriteEntry(ex.ToString(), EventLogEntryType.Error)
        End Using
    End Sub

End Module
