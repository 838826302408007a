' Reads and writes user accounts in the Utilizador table for one application and school, and
' builds MembershipUser objects for a membership layer. The constructor passes the school id to
' QuerierBase. Most login queries filter by that schoolID through the EscolaSede column, while
' lookups by PK_Utilizador and the inherited UserExists checks cover every school. Passwords are
' stored only as salted hashes: CreateHash when writing and VerifyPassword when checking a login.
' The paged searches share GetUsersFromDataTable, and HydrateUser builds each returned user with
' the integer key in ProviderUserKey, which UpdateUser reads back.
Imports System.Data.SqlClient
Imports System.Web.Security

Imports MembershipRolesProfiles.PasswordSecurity.PasswordStorage

Friend Class MembershipQuerier
    Inherits QuerierBase
    Implements IMembershipQuerier

    ''' <summary>
    ''' QuerierBase resolves the application name to appID during construction, so an unknown name
    ''' throws here before any query runs.
    ''' </summary>
    Public Sub New(dataAccess As IDataAccess, application As String, idEscola As Integer)
        MyBase.New(dataAccess, application, idEscola)
    End Sub


    ''' <summary>
    ''' Stores a new hash without checking the old password. The row is matched by Login and
    ''' EscolaSede, so a missing login, or one that exists only in another school, updates nothing
    ''' and raises no error. The change date comes from the database clock through getdate().
    ''' </summary>
    Friend Sub ForceChangePassword(user As String, newPassword As String)
        Dim sql As String = "
update Utilizador 
set SaltedHash = @p0, DataAlteracaoPassword = getdate() 
where Login = @p1 and EscolaSede = @p2"
        ' CreateHash salts and hashes the plain password, and only the resulting string is sent to
        ' the database.
        Dim saltedHash As String = CreateHash(newPassword)

        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = saltedHash
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.VarChar)).Value = user
            cmd.Parameters.Add(New SqlParameter("@p2", SqlDbType.Int)).Value = schoolID
            db.Execute(cmd)
        End Using
    End Sub


    ''' <summary>
    ''' Throws ArgumentException when the old password does not verify; nothing changes then.
    ''' </summary>
    Public Sub ChangePassword(user As String, oldPassword As String, newPassword As String) Implements IMembershipQuerier.ChangePassword
        ' Verification runs first and within this school, so a wrong old password never reaches
        ' the update.
        If UserIsValid(user, oldPassword) Then
            ForceChangePassword(user, newPassword)
        Else
            Throw New ArgumentException("The old password of '" & user & "' is wrong.", "oldPassword")
        End If
    End Sub


    ''' <summary>
    ''' Matches the email exactly within this school. When no row matches, the caller gets an
    ''' ArgumentException instead of Nothing.
    ''' </summary>
    Public Function GetUserNameByEmail(email As String) As String Implements IMembershipQuerier.GetUserNameByEmail
        Dim username As String
        Using cmd As New SqlCommand("Select Login from Utilizador where Email = @p0 And EscolaSede = @p1")
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = email
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = schoolID
            Dim dt As DataTable = db.GetDataTable(cmd)
            If dt.Rows.Count = 0 Then
                Throw New ArgumentException("User With email '" & email & "' not found.", "email")
            End If
            username = db.Pull(dt, "Login")
        End Using
        Return username
    End Function


    ''' <summary>
    ''' An unknown login and a wrong password both return False, so callers cannot tell them apart.
    ''' The login is looked up only in this school.
    ''' </summary>
    Public Function UserIsValid(login As String, password As String) As Boolean Implements IMembershipQuerier.UserIsValid
        Using cmd As New SqlCommand("select SaltedHash from Utilizador where Login = @p0 and EscolaSede = @p1")
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = login
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = schoolID
            Dim dt As DataTable = db.GetDataTable(cmd)
            If dt.Rows.Count = 0 Then
                Return False
            End If
            Dim saltedHash As String = db.Pull(dt, "SaltedHash", "")
            Return VerifyPassword(password, saltedHash)
        End Using
    End Function


    ''' <summary>
    ''' Looks up by PK_Utilizador alone, so it finds users of any school. A missing id throws here,
    ''' whereas the login overload returns Nothing.
    ''' </summary>
    Public Function GetUser(id As Integer) As MembershipUser Implements IMembershipQuerier.GetUser
        ' The existence check ensures the select below returns a row for Pull to read.
        If Not UserExists(id) Then
            Throw New ArgumentException("User with id '" & id & "' not found.", "id")
        End If

        Dim user As MembershipUser
        ' Style 120 in convert returns the date as text in the form yyyy-mm-dd hh:mi:ss, and
        ' Pull(Of Date) reads that text back under the alias D.
        Dim sql As String = "
select Login, Email, convert(varchar, DataAlteracaoPassword, 120) D 
from Utilizador 
where PK_Utilizador = @p0"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.Int)).Value = id
            Dim dt As DataTable = db.GetDataTable(cmd)
            Dim login As String = db.Pull(dt, "Login")
            Dim email As String = db.Pull(dt, "Email")
            Dim passwordLastChanged As Date = db.Pull(Of Date)(dt, "D")

            user = HydrateUser(id, login, email, passwordLastChanged)
        End Using
        Return user
    End Function


    <Obsolete("Passwords are Not saved, just hashes")>
    Public Function GetPassword(username As String) As String Implements IMembershipQuerier.GetPassword
        Throw New NotImplementedException("Passwords are Not saved, just hashes.")
    End Function


    ''' <summary>
    ''' The ProviderUserKey of the returned user is the PK_Utilizador read here, and UpdateUser
    ''' later binds it as the row key.
    ''' </summary>
    Public Function GetUser(login As String) As MembershipUser Implements IMembershipQuerier.GetUser
        ' Unusually, this method returns null if the user doesn't exist.
        If Not UserExists(login) Then
            Return Nothing
        End If

        Dim user As MembershipUser

        Dim sql As String = "
select PK_Utilizador, Email, convert(varchar, DataAlteracaoPassword, 120) D 
from Utilizador 
where Login = @p0 and EscolaSede = @p1"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = login
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = schoolID
            Dim dt As DataTable = db.GetDataTable(cmd)
            ' The login may exist only in another school.
            If dt.Rows.Count = 0 Then Return Nothing
            Dim id As Integer = db.Pull(Of Integer)(dt, "PK_Utilizador")
            Dim email As String = db.Pull(dt, "Email")
            Dim passwordLastChanged As Date = db.Pull(Of Date)(dt, "D")

            user = HydrateUser(id, login, email, passwordLastChanged)
        End Using
        Return user
    End Function


    ''' <summary>
    ''' UserExists searches every school, so a new login must be unique across all schools and not
    ''' just this one.
    ''' </summary>
    Public Function CreateUser(login As String, password As String, email As String) As MembershipUser Implements IMembershipQuerier.CreateUser
        If UserExists(login) Then
            Throw New ArgumentException("The user name '" & login & "' is taken.", "login")
        End If

        Dim user As MembershipUser
        Dim saltedHash As String = CreateHash(password)
        ' The insert and SCOPE_IDENTITY run in one batch, so NewId is the identity created by this
        ' insert. PodeApagar = 1 makes the new row removable by DeleteUser.
        Dim sql As String = "
insert into Utilizador (Login, SaltedHash, Email, EscolaSede, PodeApagar, DataAlteracaoPassword) 
values (@p0, @p1, @p2, @p3, 1, getdate()); 
select SCOPE_IDENTITY() as NewId;"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = login
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.VarChar)).Value = saltedHash
            cmd.Parameters.Add(New SqlParameter("@p2", SqlDbType.VarChar)).Value = email
            cmd.Parameters.Add(New SqlParameter("@p3", SqlDbType.Int)).Value = schoolID
            Dim dt As DataTable = db.GetDataTable(cmd)
            Dim id As Integer = db.Pull(Of Integer)(dt, "NewId")

            ' Now is the application server's clock, while the row holds the database's getdate(),
            ' so the two timestamps can differ slightly.
            user = HydrateUser(id, login, email, Now)
        End Using
        Return user
    End Function


    ''' <summary>
    ''' GetUserIdByLogin throws ArgumentException for an unknown login before anything is deleted.
    ''' That lookup is not limited to this school.
    ''' </summary>
    Public Sub DeleteUser(login As String) Implements IMembershipQuerier.DeleteUser
        Dim id As Integer = GetUserIdByLogin(login)

        ' An upper bound of 1 gives two slots, one for each command.
        Dim commands(1) As IDbCommand

        ' Role links are deleted first so that no UtilizadorNoPerfil row is left pointing at the
        ' user. Both deletes skip rows whose PodeApagar is not 1, so a protected user stays in
        ' place and no error is raised.
        Using cmd1 As New SqlCommand("delete UtilizadorNoPerfil where PodeApagar = 1 and FK_Utilizador = @p0")
            Using cmd2 As New SqlCommand("delete Utilizador where PodeApagar = 1 and PK_Utilizador = @p0")
                cmd1.Parameters.Add(New SqlParameter("@p0", SqlDbType.Int)).Value = id
                cmd2.Parameters.Add(New SqlParameter("@p0", SqlDbType.Int)).Value = id
                commands(0) = cmd1
                commands(1) = cmd2
                db.ExecuteInTransaction(commands)
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Performs a prefix match: the email plus % is passed to LIKE, so "ab" finds "abc@x" and an
    ''' empty string matches every non-null email in the school. Any % or _ in the input also acts
    ''' as a wildcard.
    ''' </summary>
    Public Function FindUsersByEmail(email As String, pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection Implements IMembershipQuerier.FindUsersByEmail
        Dim sql As String = "
select PK_Utilizador, Login, Email, DataAlteracaoPassword D 
from Utilizador 
where Email like (@p0) and EscolaSede = @p1"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = email + "%"
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = schoolID
            Return GetUsersFromDataTable(db.GetDataTable(cmd), pageIndex, pageSize, totalRecords)
        End Using
    End Function


    ''' <summary>
    ''' Uses the same prefix LIKE as FindUsersByEmail, but on Login.
    ''' </summary>
    Public Function FindUsersByName(username As String, pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection Implements IMembershipQuerier.FindUsersByName
        Dim sql As String = "
select PK_Utilizador, Login, Email, DataAlteracaoPassword D 
from Utilizador 
where Login like (@p0) and EscolaSede = @p1"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = username + "%"
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = schoolID
            Return GetUsersFromDataTable(db.GetDataTable(cmd), pageIndex, pageSize, totalRecords)
        End Using
    End Function


    ''' <summary>
    ''' Loads every user of the school and pages them in memory, so totalRecords is the full count
    ''' for the school.
    ''' </summary>
    Public Function GetAllUsers(pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection Implements IMembershipQuerier.GetAllUsers
        Dim sql As String = "
select PK_Utilizador, Login, Email, DataAlteracaoPassword D 
from Utilizador 
where EscolaSede = @p0"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.Int)).Value = schoolID
            Return GetUsersFromDataTable(db.GetDataTable(cmd), pageIndex, pageSize, totalRecords)
        End Using
    End Function

    ''' <summary>
    ''' Pages in memory over the full result and always sets totalRecords to the full row count.
    ''' Example: pageIndex 2 with pageSize 10 gives rows 20 to 29. With 25 rows, lastRec is clamped
    ''' to 24 and five users are returned. With 20 rows, firstRec 20 is past the end and an empty
    ''' collection is returned.
    ''' </summary>
    Private Function GetUsersFromDataTable(dt As DataTable, pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
        Dim users As New MembershipUserCollection()
        totalRecords = dt.Rows.Count
        ' Holds only the logins seen on this page. List.Contains compares case-sensitively, so
        ' "Ab" and "ab" both pass the duplicate check.
        Dim addedLoginNames As New List(Of String)

        Dim firstRec As Integer = pageIndex * pageSize
        ' A pageSize of 0 makes lastRec equal firstRec - 1, so the loop below runs zero times.
        Dim lastRec As Integer = firstRec + pageSize - 1
        If firstRec >= dt.Rows.Count Then
            ' No results to show.
            Return users
        End If
        If lastRec >= dt.Rows.Count Then
            lastRec = dt.Rows.Count - 1
        End If

        For i As Integer = firstRec To lastRec
            Dim id As Integer = db.Pull(Of Integer)(dt, i, "PK_Utilizador")
            Dim login As String = db.Pull(dt, i, "Login")
            Dim email As String = db.Pull(dt, i, "Email")
            Dim passwordLastChanged As Date = db.Pull(Of Date)(dt, i, "D")

            ' Quick sanity check. This should never be true, but you never know.
            If addedLoginNames.Contains(login) Then
                Throw New ApplicationException("Foram encontradas logins repetidas: login='" & login & "', id='" & id & "'")
            Else
                addedLoginNames.Add(login)
            End If

            Dim user As MembershipUser = HydrateUser(id, login, email, passwordLastChanged)
            users.Add(user)
        Next
        Return users
    End Function

    ''' <summary>
    ''' Writes only Email. ProviderUserKey must hold the integer PK_Utilizador, as HydrateUser sets
    ''' it. The update is not limited to the school.
    ''' </summary>
    Public Sub UpdateUser(user As System.Web.Security.MembershipUser) Implements IMembershipQuerier.UpdateUser
        If user Is Nothing Then Throw New ArgumentNullException("user")
        Dim sql As String = "update Utilizador set Email = @p0 where PK_Utilizador = @p1"
        Using cmd As New SqlCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = user.Email
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = user.ProviderUserKey
            db.Execute(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Logins that differ only in case count as equal, so renaming "Ab" to "ab" does nothing at
    ''' all. The update matches Login alone, and the taken check covers every school.
    ''' </summary>
    Public Sub ChangeLogin(oldLogin As String, newLogin As String) Implements IMembershipQuerier.ChangeLogin
        If oldLogin.ToLower() <> newLogin.ToLower() Then
            If UserExists(newLogin) Then
                Throw New ArgumentException("The user name '" & newLogin & "' is taken.", "oldLogin")
            Else
                Dim sql As String = "update Utilizador set Login = @p0 where Login = @p1"
                Using cmd As New SqlCommand(sql)
                    cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = newLogin
                    cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.VarChar)).Value = oldLogin
                    db.Execute(cmd)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a MembershipUser under the configured default provider's name, with the integer id as
    ''' ProviderUserKey, an empty question and comment, approved and not locked out. Creation, last
    ''' login, last activity and last lockout dates are all set to Now, since none of them is read
    ''' from the table. Only lastPasswordChange comes from the data.
    ''' </summary>
    Private Shared Function HydrateUser(id As Integer, login As String, email As String,
                                        lastPasswordChange As Date) As MembershipUser
        Return New MembershipUser(System.Web.Security.Membership.Provider.Name, login, id, email,
                                  "", "", True, False, Now, Now, Now, lastPasswordChange, Now)
    End Function

    ''' <summary>
    ''' Maps each user id to the names of the roles it holds in this application. Users with no role
    ''' in it get no key at all. Roles are filtered by appID only, not by school.
    ''' </summary>
    Public Function GetRolesForUsers(idsUsers As IEnumerable(Of Integer)) As Dictionary(Of Integer, List(Of String))
        Dim data = New Dictionary(Of Integer, List(Of String))
        ' The early return avoids building an empty in () list, which SQL Server rejects.
        If idsUsers Is Nothing OrElse Not idsUsers.Any Then
            Return data
        End If

        Dim sql As String =
                "select PK_Utilizador, PerfilDaAplicacao.Nome from " &
                "PerfilDaAplicacao join UtilizadorNoPerfil " &
                "on PK_PerfilDaAplicacao = FK_PerfilDaAplicacao " &
                "join Utilizador on FK_Utilizador = PK_Utilizador " &
                "where FK_Aplicacao = @p1 AND PK_Utilizador in ({0})"

        ' The ids are Integers, so the joined list holds only digits and commas: {3, 7} becomes in
        ' (3,7). Duplicate ids simply repeat in the list.
        sql = String.Format(sql, String.Join(",", idsUsers))
        Using command As New SqlCommand(sql)
            command.Parameters.Add(New SqlParameter("@p1", SqlDbType.Int)).Value = appID
            Dim dataTable As DataTable = db.GetDataTable(command)
            For Each row As DataRow In dataTable.Rows
                Dim userId As Integer = db.Pull(Of Integer)(row, "PK_Utilizador")
                Dim role As String = db.Pull(row, "Nome")
                ' A user's first role creates a one-item list, and later rows for that user append
                ' to it.
                If data.ContainsKey(userId) Then
                    data(userId).Add(role)
                Else
                    data(userId) = {role}.ToList()
                End If
            Next
            Return data
        End Using
    End Function
End Class
