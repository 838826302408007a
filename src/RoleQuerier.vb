' Manages application roles in PerfilDaAplicacao and their links to users in UtilizadorNoPerfil.
' Every role lookup is limited to the appID that QuerierBase resolves from the application name.
' The user side of the joins matches Login with no school filter. Several methods check before
' they write: CreateRole and AddUserToRole skip rows that already exist, and DeleteRole refuses
' while any link row points at the role.
Imports System.Data.SqlClient

Friend Class RoleQuerier

    Inherits QuerierBase

    ''' <summary>
    ''' School 0 is passed, and none of the queries in this class read schoolID.
    ''' </summary>
    Public Sub New(dataAccess As IDataAccess, application As String)
        MyBase.New(dataAccess, application, 0)
    End Sub


    ''' <summary>
    ''' Matches the name within this application only, so the same name may exist under another
    ''' application.
    ''' </summary>
    Public Function RoleExists(role As String) As Boolean
        Dim sql As String = "select PK_PerfilDaAplicacao from PerfilDaAplicacao where Nome = @p0 and FK_Aplicacao = @p1"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = role
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = appID
            Dim dt As DataTable = db.GetDataTable(cmd)
            Return dt.Rows.Count > 0
        End Using
    End Function


    Public Function RoleExists(roleId As Integer) As Boolean
        Dim sql As String = "select PK_PerfilDaAplicacao from PerfilDaAplicacao where PK_PerfilDaAplicacao = @p0 and FK_Aplicacao = @p1"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.Int)).Value = roleId
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = appID
            Dim dt As DataTable = db.GetDataTable(cmd)
            Return dt.Rows.Count > 0
        End Using
    End Function


    ''' <summary>
    ''' Does nothing when the name already exists for this application, so repeated calls leave a
    ''' single row.
    ''' </summary>
    Public Sub CreateRole(role As String)
        If Not RoleExists(role) Then
            Dim sql As String = "insert into PerfilDaAplicacao (Nome, FK_Aplicacao) values (@p0, @p1)"
            Using cmd As New SqlCommand(sql)
                cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = role
                cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = appID
                db.Execute(cmd)
            End Using
        End If
    End Sub


    ''' <summary>
    ''' Returns True once the delete runs, or throws InvalidOperationException when users are
    ''' linked. The link check counts every UtilizadorNoPerfil row regardless of its PodeApagar, so
    ''' a role is deleted only when no link remains.
    ''' </summary>
    Public Function DeleteRole(role As String) As Boolean
        Dim roleId As Integer = GetRoleIdByName(role)

        Dim sql As String = "select FK_Utilizador from UtilizadorNoPerfil where FK_PerfilDaAplicacao = @p0"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.Int)).Value = roleId
            Dim dt As DataTable = db.GetDataTable(cmd)
            If dt.Rows.Count > 0 Then
                Dim message As String = "Role '" & role & "' can't be deleted because there are users assigned to it."
                Throw New InvalidOperationException(message)
            End If
        End Using

        ' No users are assigned to the role.
        sql = "delete PerfilDaAplicacao where Nome = @p0 and FK_Aplicacao = @p1"
        ' The delete matches by name and application, the same pair GetRoleIdByName used.
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = role
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = appID
            db.Execute(cmd)
            Return True
        End Using
    End Function


    ''' <summary>
    ''' IsUserInRole calls RoleExists before this, so the select has a row for Pull to read.
    ''' </summary>
    Public Function GetRoleIdByName(role As String) As Integer
        Dim sql As String = "select PK_PerfilDaAplicacao from PerfilDaAplicacao where Nome = @p0 and FK_Aplicacao = @p1"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = role
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = appID
            Dim dt As DataTable = db.GetDataTable(cmd)
            Return db.Pull(Of Integer)(dt, "PK_PerfilDaAplicacao")
        End Using
    End Function


    ''' <summary>
    ''' The order by returns the names sorted by Nome.
    ''' </summary>
    Public Function RolesAsArray() As String()
        Dim sql As String = "select Nome from PerfilDaAplicacao where FK_Aplicacao = @p0 order by Nome"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.Int)).Value = appID
            Dim dt As DataTable = db.GetDataTable(cmd)
            Dim roles As List(Of String) = db.PullList(dt, "Nome")
            Return roles.ToArray()
        End Using
    End Function


    ''' <summary>
    ''' Returns early when the pair is already linked, so calling twice still adds only one row.
    ''' Neither id is checked against Utilizador or PerfilDaAplicacao here.
    ''' </summary>
    Public Sub AddUserToRole(userId As Integer, roleId As Integer)
        Dim lookup As String = "select PK_UtilizadorNoPerfil from UtilizadorNoPerfil where FK_Utilizador = @p0 and FK_PerfilDaAplicacao = @p1"
        Using lookupCmd As New SqlCommand(lookup)
            lookupCmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.Int)).Value = userId
            lookupCmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = roleId
            Dim dt As DataTable = db.GetDataTable(lookupCmd)
            If dt.Rows.Count > 0 Then
                ' The user is already assigned to the role. Nothing to do.
                Return
            End If
        End Using

        Dim sql As String = "insert into UtilizadorNoPerfil (FK_Utilizador, FK_PerfilDaAplicacao) values (@p0, @p1)"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.Int)).Value = userId
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = roleId
            db.Execute(cmd)
        End Using
    End Sub


    ''' <summary>
    ''' Removes only links with PodeApagar = 1. A protected or missing link is left as it is, and no
    ''' error is raised.
    ''' </summary>
    Public Sub RemoveUserFromRole(userId As Integer, roleId As Integer)
        Dim sql As String = "delete UtilizadorNoPerfil where PodeApagar = 1 and FK_Utilizador = @p0 and FK_PerfilDaAplicacao = @p1"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.Int)).Value = userId
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = roleId
            db.Execute(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' A missing user or role returns False before the id lookups run, and GetUserIdByLogin would
    ''' throw for a missing login. RoleExists also confirms the role belongs to this application,
    ''' since the link query has no FK_Aplicacao filter. The login is matched across every school.
    ''' </summary>
    Public Function IsUserInRole(login As String, role As String) As Boolean
        If Not UserExists(login) Then
            Return False
        End If

        If Not RoleExists(role) Then
            Return False
        End If

        Dim loginId As Integer = GetUserIdByLogin(login)
        Dim roleId As Integer = GetRoleIdByName(role)

        Dim sql As String = "select PK_UtilizadorNoPerfil from UtilizadorNoPerfil where FK_Utilizador = @p0 and FK_PerfilDaAplicacao = @p1"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.Int)).Value = loginId
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = roleId
            Dim dt As DataTable = db.GetDataTable(cmd)
            Return dt.Rows.Count > 0
        End Using
    End Function

    ''' <summary>
    ''' Runs the same test by id. RoleExists(roleId) confirms the role belongs to this application,
    ''' since the link query itself does not filter by FK_Aplicacao.
    ''' </summary>
    Private Function IsUserInRole(loginId As Integer, roleId As Integer) As Boolean
        If Not UserExists(loginId) Then
            Return False
        End If

        If Not RoleExists(roleId) Then
            Return False
        End If

        Dim sql As String = "select PK_UtilizadorNoPerfil from UtilizadorNoPerfil where FK_Utilizador = @p0 and FK_PerfilDaAplicacao = @p1"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.Int)).Value = loginId
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = roleId
            Dim dt As DataTable = db.GetDataTable(cmd)
            Return dt.Rows.Count > 0
        End Using
    End Function

    ''' <summary>
    ''' Returns this application's roles sorted by name. The login is matched with no school filter.
    ''' </summary>
    Public Function GetRolesForUser(login As String) As String()
        Dim sql As String = "select Nome from PerfilDaAplicacao join UtilizadorNoPerfil on PK_PerfilDaAplicacao = FK_PerfilDaAplicacao join Utilizador on FK_Utilizador = PK_Utilizador where Login = @p0 and FK_Aplicacao = @p1 order by Nome"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = login
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = appID
            Dim dt As DataTable = db.GetDataTable(cmd)
            Dim roles As List(Of String) = db.PullList(dt, "Nome")
            Return roles.ToArray()
        End Using
    End Function


    ''' <summary>
    ''' Returns the logins of users from every school who hold the role, sorted by Login.
    ''' </summary>
    Public Function GetUsersInRole(role As String) As String()
        Dim sql As String = "select Login from PerfilDaAplicacao join UtilizadorNoPerfil on PK_PerfilDaAplicacao = FK_PerfilDaAplicacao join Utilizador on FK_Utilizador = PK_Utilizador where Nome = @p0 and FK_Aplicacao = @p1 order by Login"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = role
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = appID
            Dim dt As DataTable = db.GetDataTable(cmd)
            Dim users As List(Of String) = db.PullList(dt, "Login")
            Return users.ToArray()
        End Using
    End Function


    ''' <summary>
    ''' Unlike FindUsersByName, this wraps the search in % on both sides, so it matches anywhere in
    ''' the login: "bc" finds both "abc" and "bcd".
    ''' </summary>
    Public Function FindUsersInRole(role As String, userSearch As String) As String()
        Dim sql As String = "select Login from PerfilDaAplicacao join UtilizadorNoPerfil on PK_PerfilDaAplicacao = FK_PerfilDaAplicacao join Utilizador on FK_Utilizador = PK_Utilizador where Nome = @p0 and FK_Aplicacao = @p1 and Login like (@p2) order by Login"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = role
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = appID
            cmd.Parameters.Add(New SqlParameter("@p2", SqlDbType.VarChar)).Value = "%" & userSearch & "%"
            Dim dt As DataTable = db.GetDataTable(cmd)
            Dim users As List(Of String) = db.PullList(dt, "Login")
            Return users.ToArray()
        End Using
    End Function

End Class
