''' <summary>
''' Exercises the configured role provider through System.Web.Security.Roles in the shared "Web
''' application" collection, with each test creating its own logins through CreateUsers and its own
''' role names. Tests cover duplicate creation, adding and removing users when some names are
''' unknown, sorting of results, substring search, deleting only empty roles, and separation from a
''' second MembershipRolesProfiles.Roles instance. Where a database failure must surface,
''' WithoutTable renames UtilizadorNoPerfil for the duration of the call.
''' </summary>
<Collection("Web application")>
Public Class RolesTests

    ''' <summary>
    ''' Creates each login with the same password and an email built from the login, so the logins
    ''' must not already exist anywhere in the shared database.
    ''' </summary>
    Private Shared Sub CreateUsers(ParamArray logins As String())
        For Each login In logins
            System.Web.Security.Membership.CreateUser(login, "Segredo#1", login & "@escola.pt")
        Next
    End Sub

    <Fact>
    Public Sub CreateRoleTwiceLeavesOneRole()
        System.Web.Security.Roles.CreateRole("Unico")
        ' The second creation goes straight to the provider and must neither throw nor add a
        ' second role, as the next assertions check.
        System.Web.Security.Roles.Provider.CreateRole("Unico")
        Assert.True(System.Web.Security.Roles.RoleExists("Unico"))
        Assert.Single(System.Web.Security.Roles.GetAllRoles(), "Unico")
        Assert.False(System.Web.Security.Roles.RoleExists("Inexistente"))
    End Sub

    <Fact>
    Public Sub AddUsersToRolesPassesOverUnknownUsersAndRoles()
        CreateUsers("juntar")
        System.Web.Security.Roles.CreateRole("Juntos")
        ' Unknown users and roles in the arrays are passed over without error, and only the known
        ' pair is linked.
        System.Web.Security.Roles.Provider.AddUsersToRoles({"juntar", "desconhecido"}, {"Juntos", "Desconhecido"})
        Assert.True(System.Web.Security.Roles.IsUserInRole("juntar", "Juntos"))
        Assert.False(System.Web.Security.Roles.IsUserInRole("desconhecido", "Juntos"))
        Assert.False(System.Web.Security.Roles.IsUserInRole("juntar", "Desconhecido"))
        ' While UtilizadorNoPerfil is renamed, the SqlException must reach the caller.
        WithoutTable("UtilizadorNoPerfil", Sub() Assert.Throws(Of Data.SqlClient.SqlException)(Sub() System.Web.Security.Roles.AddUsersToRoles({"juntar"}, {"Juntos"})))
    End Sub

    <Fact>
    Public Sub RemoveUsersFromRoles()
        CreateUsers("sair", "ficar")
        System.Web.Security.Roles.CreateRole("Saida")
        System.Web.Security.Roles.AddUsersToRoles({"sair", "ficar"}, {"Saida"})
        System.Web.Security.Roles.RemoveUsersFromRoles({"sair"}, {"Saida"})
        ' Only the removed user leaves the role; the other member stays.
        Assert.Equal({"ficar"}, System.Web.Security.Roles.GetUsersInRole("Saida"))
        WithoutTable("UtilizadorNoPerfil", Sub() Assert.Throws(Of Data.SqlClient.SqlException)(Sub() System.Web.Security.Roles.RemoveUsersFromRoles({"ficar"}, {"Saida"})))
    End Sub

    <Fact>
    Public Sub GetRolesForUserAndGetAllRolesAreSortedByName()
        CreateUsers("ordenar")
        System.Web.Security.Roles.CreateRole("Zulu")
        System.Web.Security.Roles.CreateRole("Alfa")
        System.Web.Security.Roles.AddUsersToRoles({"ordenar"}, {"Zulu", "Alfa"})
        ' Roles added as Zulu then Alfa come back sorted by name. GetAllRoles must already be in
        ' case-insensitive ordinal order.
        Assert.Equal({"Alfa", "Zulu"}, System.Web.Security.Roles.GetRolesForUser("ordenar"))
        Dim all = System.Web.Security.Roles.GetAllRoles()
        Assert.Equal(all.OrderBy(Function(r) r, StringComparer.OrdinalIgnoreCase), all)
    End Sub

    <Fact>
    Public Sub GetUsersInRole()
        CreateUsers("membro1", "membro2")
        System.Web.Security.Roles.CreateRole("Membros")
        System.Web.Security.Roles.AddUsersToRoles({"membro2", "membro1"}, {"Membros"})
        ' Users added as membro2 then membro1 come back sorted.
        Assert.Equal({"membro1", "membro2"}, System.Web.Security.Roles.GetUsersInRole("Membros"))
    End Sub

    <Fact>
    Public Sub FindUsersInRoleMatchesInsideTheLogin()
        CreateUsers("joana", "anabela", "rui")
        System.Web.Security.Roles.CreateRole("Procura")
        System.Web.Security.Roles.AddUsersToRoles({"joana", "anabela", "rui"}, {"Procura"})
        ' The pattern matches anywhere inside the login, so both logins that contain it come back
        ' sorted and rui is left out.
        Assert.Equal({"anabela", "joana"}, System.Web.Security.Roles.FindUsersInRole("Procura", "ana"))
    End Sub

    <Fact>
    Public Sub DeleteRoleOnlyOnceItIsEmpty()
        CreateUsers("ocupante")
        System.Web.Security.Roles.CreateRole("Ocupado")
        System.Web.Security.Roles.AddUserToRole("ocupante", "Ocupado")
        ' While the role has a member, DeleteRole returns False and the membership stays; once the
        ' member is removed, the deletion succeeds.
        Assert.False(System.Web.Security.Roles.DeleteRole("Ocupado"))
        Assert.True(System.Web.Security.Roles.IsUserInRole("ocupante", "Ocupado"))
        System.Web.Security.Roles.RemoveUserFromRole("ocupante", "Ocupado")
        Assert.True(System.Web.Security.Roles.DeleteRole("Ocupado"))
        Assert.False(System.Web.Security.Roles.RoleExists("Ocupado"))
    End Sub

    <Fact>
    Public Sub RolesOfAnotherApplicationAreNeverSeen()
        CreateUsers("visitante")
        ' A second Roles instance built with other arguments creates and fills a role that the
        ' configured provider must not see in RoleExists, GetAllRoles or GetRolesForUser.
        Dim outra As New MembershipRolesProfiles.Roles("Outra", "Outra", "MembershipRolesProfiles")
        outra.CreateRole("SoDaOutra")
        outra.AddUsersToRoles({"visitante"}, {"SoDaOutra"})
        Assert.True(outra.IsUserInRole("visitante", "SoDaOutra"))
        Assert.False(System.Web.Security.Roles.RoleExists("SoDaOutra"))
        Assert.DoesNotContain("SoDaOutra", System.Web.Security.Roles.GetAllRoles())
        Assert.Empty(System.Web.Security.Roles.GetRolesForUser("visitante"))
    End Sub

End Class
