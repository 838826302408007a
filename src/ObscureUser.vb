''' <summary>
''' Turns the configured setting into the connection string that DataAccessBase opens. The setting
''' holds the connection string itself; an empty or missing setting stays empty.
''' </summary>
Friend Class ObscureUser

    Public Shared Function SetupConnectionString(setting As String) As String
        Return setting
    End Function

End Class
