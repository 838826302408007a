''' <summary>
''' Does the host's part that ASP.NET does for a web application: System.Web reads its
''' configuration from the Web.config of the application's folder, here the tests' output folder,
''' once the domain is marked as hosted, as Mono's ASP.NET hosts mark it.
''' The provider tests share it and run one after another against the one database.
''' </summary>
Public Class WebHost
    Public Sub New()
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".:!MonoAspNetHostedApp!:.", "yes")
    End Sub
End Class

<CollectionDefinition("Web application")>
Public Class WebApplicationCollection
    Implements ICollectionFixture(Of WebHost)
End Class

''' <summary>
''' Statements that the tests run on the stand-in's database beside the providers.
''' </summary>
Public Module TestDatabase

    Public ReadOnly Property Connection As String
        Get
            Return Configuration.ConfigurationManager.AppSettings("MembershipRolesProfiles")
        End Get
    End Property

    Public Sub Execute(sql As String, ParamArray values As Object())
        Using cnn As New Data.SqlClient.SqlConnection(Connection), cmd As New Data.SqlClient.SqlCommand(sql, cnn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cnn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs action while the table is renamed (SQLite's form, which the stand-in passes on), so
    ''' that the providers' statements on it fail as on a database error.
    ''' </summary>
    Public Sub WithoutTable(table As String, action As Action)
        Execute("alter table " & table & " rename to " & table & "Ausente")
        Try
            action()
        Finally
            Execute("alter table " & table & "Ausente rename to " & table)
        End Try
    End Sub

End Module
