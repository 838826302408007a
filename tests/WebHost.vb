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
