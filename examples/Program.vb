''' <summary>
''' Uses the library as a web application does: App.config registers the providers, and the
''' program reaches them through System.Web.Security.Membership and Roles alone.
''' </summary>
Module Program

    Sub Main()
        Dim user As MembershipUser = Membership.CreateUser("ana", "Segredo#1", "ana@escola.pt")
        Console.WriteLine("Utilizador criado: " & user.UserName)
        Console.WriteLine("Password válida: " & Membership.ValidateUser("ana", "Segredo#1"))

        Roles.CreateRole("Professores")
        Roles.AddUserToRole("ana", "Professores")
        Console.WriteLine("Perfis de ana: " & String.Join(", ", Roles.GetRolesForUser("ana")))

        Dim historico As New MembershipRolesProfiles.UtilizadorHistorico(ConfigurationManager.AppSettings("MembershipRolesProfiles"), Membership.ApplicationName)
        historico.PerfilAdicionado(CInt(user.ProviderUserKey), "127.0.0.1", "Professores", CInt(user.ProviderUserKey))
        Console.WriteLine("Histórico: perfil Professores adicionado a ana")
    End Sub

End Module
