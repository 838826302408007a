' Exercises the configured membership provider end to end through System.Web.Security.Membership,
' in the shared "Web application" collection so these tests run one after another against the one
' database. Tests that need a user create one under a login of their own, so they do not collide.
' They cover creation, validation, password change, lookups by login, key and email, paging with
' total counts, update, deletion with role cleanup, and initialization errors. Some tests reach
' the database directly through Execute and WithoutTable. LogEntries reads the Application event
' log, so error paths are checked by comparing entries taken before and after a call.
Imports System.Collections.Specialized
Imports System.Web.Security

<Collection("Web application")>
Public Class MembershipTests

    <Fact>
    Public Sub CreateUserThenValidateUser()
        System.Web.Security.Membership.CreateUser("validar", "Segredo#1", "validar@escola.pt")
        Assert.True(System.Web.Security.Membership.ValidateUser("validar", "Segredo#1"))
        Assert.False(System.Web.Security.Membership.ValidateUser("validar", "Errado#1"))
    End Sub

    <Fact>
    Public Sub CreateUserRefusesSpacesAroundTheLoginAndATakenLogin()
        Dim status As MembershipCreateStatus
        ' Calling the provider directly with a leading space in the login must raise
        ' ArgumentException naming the username parameter; the trimmed login must then fail to
        ' validate, showing that nothing was stored.
        Dim e = Assert.Throws(Of ArgumentException)(Sub() System.Web.Security.Membership.Provider.CreateUser(" espaco", "Segredo#1", "e@escola.pt", Nothing, Nothing, True, Nothing, status))
        Assert.Equal("username", e.ParamName)
        Assert.False(System.Web.Security.Membership.Provider.ValidateUser("espaco", "Segredo#1"))
        System.Web.Security.Membership.CreateUser("ocupado", "Segredo#1", "o@escola.pt")
        ' A second creation with the same login must fail with some ArgumentException subtype, and
        ' the first password must still validate afterwards.
        Assert.ThrowsAny(Of ArgumentException)(Sub() System.Web.Security.Membership.CreateUser("ocupado", "Outro#123", "o@escola.pt"))
        Assert.True(System.Web.Security.Membership.ValidateUser("ocupado", "Segredo#1"))
    End Sub

    <Fact>
    Public Sub ChangePasswordNeedsTheOldPassword()
        Dim user = System.Web.Security.Membership.CreateUser("mudar", "Segredo#1", "m@escola.pt")
        ' A wrong old password makes ChangePassword return False and leaves the stored password as
        ' it was, which the next assertion checks.
        Assert.False(user.ChangePassword("Errado#1", "Nova#1234"))
        Assert.True(System.Web.Security.Membership.ValidateUser("mudar", "Segredo#1"))
        Assert.True(user.ChangePassword("Segredo#1", "Nova#1234"))
        Assert.True(System.Web.Security.Membership.ValidateUser("mudar", "Nova#1234"))
        Assert.False(System.Web.Security.Membership.ValidateUser("mudar", "Segredo#1"))
    End Sub

    <Fact>
    Public Sub GetUserByLoginAndByProviderUserKey()
        System.Web.Security.Membership.CreateUser("procurar", "Segredo#1", "p@escola.pt")
        Dim byLogin = System.Web.Security.Membership.GetUser("procurar")
        Assert.Equal("MembershipRolesProfiles", byLogin.ProviderName)
        ' The provider key is an Integer, and a lookup by that key must return the same login and
        ' email.
        Assert.IsType(Of Integer)(byLogin.ProviderUserKey)
        Dim byKey = System.Web.Security.Membership.GetUser(byLogin.ProviderUserKey)
        Assert.Equal("procurar", byKey.UserName)
        Assert.Equal("p@escola.pt", byKey.Email)
        Assert.Null(System.Web.Security.Membership.GetUser("ninguem"))
        ' A Utilizador row inserted with EscolaSede 2 is not found by GetUser, and the log lists
        ' taken before and after must be equal, so this miss writes no entry under the provider's
        ' source.
        Execute("insert into Utilizador (Login, EscolaSede) values (@p0, @p1)", "deoutraescola", 2)
        Dim before = LogEntries()
        Assert.Null(System.Web.Security.Membership.GetUser("deoutraescola"))
        Assert.Equal(before, LogEntries())
    End Sub

    <Fact>
    Public Sub GetUserNameByEmail()
        System.Web.Security.Membership.CreateUser("correio", "Segredo#1", "correio@escola.pt")
        Assert.Equal("correio", System.Web.Security.Membership.GetUserNameByEmail("correio@escola.pt"))
    End Sub

    <Fact>
    Public Sub FindUsersByNamePagesAndCountsAllMatches()
        For Each login In {"pagina1", "pagina2", "pagina3"}
            System.Web.Security.Membership.CreateUser(login, "Segredo#1", login & "@paginas.pt")
        Next
        Dim total As Integer
        ' Page index 1 of size 2 over three matches holds only the third login, while total still
        ' counts all three; page 2 lies past the end and is empty.
        Dim page = System.Web.Security.Membership.FindUsersByName("pagina", 1, 2, total)
        Assert.Equal(3, total)
        Assert.Equal({"pagina3"}, page.Cast(Of MembershipUser).Select(Function(u) u.UserName))
        Assert.Empty(System.Web.Security.Membership.FindUsersByName("pagina", 2, 2, total))
    End Sub

    <Fact>
    Public Sub FindUsersByEmailPagesAndCountsAllMatches()
        For Each login In {"correio1", "correio2"}
            System.Web.Security.Membership.CreateUser(login, "Segredo#1", "caixa." & login & "@escola.pt")
        Next
        Dim total As Integer
        ' Page 0 of size 1 holds correio1 alone, while total still reports both matches.
        Dim page = System.Web.Security.Membership.FindUsersByEmail("caixa.", 0, 1, total)
        Assert.Equal(2, total)
        Assert.Equal("correio1", page.Cast(Of MembershipUser).Single().UserName)
    End Sub

    <Fact>
    Public Sub GetAllUsersPagesAndCountsEveryUser()
        System.Web.Security.Membership.CreateUser("todos", "Segredo#1", "todos@escola.pt")
        Dim total As Integer
        Dim all = System.Web.Security.Membership.GetAllUsers(0, 1000, total)
        ' With a page size of 1000 the first page holds every user, so its count equals total.
        ' Page 1 of size 1 must hold exactly one user, so the database needs at least two users
        ' when this runs.
        Assert.Equal(all.Count, total)
        Assert.NotNull(all("todos"))
        Assert.Equal(1, System.Web.Security.Membership.GetAllUsers(1, 1, total).Count)
    End Sub

    <Fact>
    Public Sub UpdateUserWritesTheEmail()
        Dim user = System.Web.Security.Membership.CreateUser("atualizar", "Segredo#1", "antigo@escola.pt")
        user.Email = "novo@escola.pt"
        System.Web.Security.Membership.UpdateUser(user)
        Assert.Equal("novo@escola.pt", System.Web.Security.Membership.GetUser("atualizar").Email)
        user.Email = "perdido@escola.pt"
        ' While Utilizador is renamed, UpdateUser must let the SqlException reach the caller.
        WithoutTable("Utilizador", Sub() Assert.Throws(Of Data.SqlClient.SqlException)(Sub() System.Web.Security.Membership.UpdateUser(user)))
    End Sub

    <Fact>
    Public Sub DeleteUserRemovesTheUserAndItsRoles()
        System.Web.Security.Membership.CreateUser("apagar", "Segredo#1", "a@escola.pt")
        System.Web.Security.Roles.CreateRole("PerfilDeQuemSeApaga")
        System.Web.Security.Roles.AddUserToRole("apagar", "PerfilDeQuemSeApaga")
        ' Deleting the user also removes its role membership, so the role is left empty and can
        ' then be deleted; a second delete of the same login returns False.
        Assert.True(System.Web.Security.Membership.DeleteUser("apagar"))
        Assert.Null(System.Web.Security.Membership.GetUser("apagar"))
        Assert.Empty(System.Web.Security.Roles.GetUsersInRole("PerfilDeQuemSeApaga"))
        Assert.True(System.Web.Security.Roles.DeleteRole("PerfilDeQuemSeApaga"))
        Assert.False(System.Web.Security.Membership.DeleteUser("apagar"))
    End Sub

    <Fact>
    Public Sub GetPasswordGivesNothingBecauseOnlyHashesAreKept()
        System.Web.Security.Membership.CreateUser("senha", "Segredo#1", "s@escola.pt")
        ' For an existing user, GetPassword returns an empty string instead of the password.
        Assert.Equal("", System.Web.Security.Membership.Provider.GetPassword("senha", Nothing))
    End Sub

    <Fact>
    Public Sub InitializeNeedsTheConnectionAndTheApplicationName()
        ' A fresh provider instance is initialized outside configuration, so each missing setting
        ' can be tested alone. First connectionStringName is absent, then applicationName, and
        ' each case raises ArgumentException with its own message.
        Dim provider As New MembershipRolesProfiles.Membership()
        Dim noConnection As New NameValueCollection From {{"applicationName", "Testes"}}
        Dim e = Assert.Throws(Of ArgumentException)(Sub() provider.Initialize("m", noConnection))
        Assert.StartsWith("A conexão à base de dados não foi encontrada", e.Message)
        Dim noApplication As New NameValueCollection From {{"connectionStringName", "MembershipRolesProfiles"}}
        e = Assert.Throws(Of ArgumentException)(Sub() provider.Initialize("m", noApplication))
        Assert.StartsWith("O nome da aplicação não foi encontrada", e.Message)
    End Sub

    <Fact>
    Public Sub ErrorPathsWriteToTheApplicationLog()
        Dim before = LogEntries()
        ' An unknown email yields an empty login and exactly one new log entry under the
        ' provider's source that contains the email.
        Assert.Equal("", System.Web.Security.Membership.GetUserNameByEmail("ninguem@escola.pt"))
        Assert.Contains("ninguem@escola.pt", LogEntries().Skip(before.Count).Single())
    End Sub

    ''' <summary>
    ''' Returns the messages of all Application log entries whose source is MembershipRolesProfiles.
    ''' Callers skip the count taken before a call, which relies on new entries being appended at
    ''' the end.
    ''' </summary>
    Private Shared Function LogEntries() As List(Of String)
        Using log As New EventLog("Application")
            Return log.Entries.Cast(Of EventLogEntry).Where(Function(e) e.Source = "MembershipRolesProfiles").Select(Function(e) e.Message).ToList()
        End Using
    End Function

End Class
