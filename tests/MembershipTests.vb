<Collection("Web application")>
Public Class MembershipTests

    <Fact>
    Public Sub CreateUserThenValidateUser()
        System.Web.Security.Membership.CreateUser("validar", "Segredo#1", "validar@escola.pt")
        Assert.True(System.Web.Security.Membership.ValidateUser("validar", "Segredo#1"))
        Assert.False(System.Web.Security.Membership.ValidateUser("validar", "Errado#1"))
    End Sub

End Class
