' Implements an ASP.NET RoleProvider that forwards role queries and changes to a RoleQuerier
' created in Initialize from app settings. Initialize must run first, directly or through the
' three-argument constructor, because every member uses the field it assigns. Read operations log
' exceptions and return False or an empty array, while role creation and membership changes log
' and rethrow. The bulk add and remove methods first resolve names to ids, dropping unknown users
' and roles, then apply every remaining user-role pair.
Imports System.Configuration
Imports System.Security
Imports System.Web
Imports System.Web.Security

Public Class Roles
  Inherits System.Web.Security.RoleProvider


  Private Q As RoleQuerier


  Sub New()

  End Sub

  ''' <summary>
  ''' This builds the same settings as the Membership constructor. Lookups in Initialize ignore
  ''' case, so ApplicationName is found under applicationName.
  ''' </summary>
  Sub New(ByVal providerName As String, ByVal applicationName As String, ByVal connectionStringName As String)
    Dim config As New Collections.Specialized.NameValueCollection()
    config.Item("name") = providerName
    config.Item("Type") = "MembershipRolesProfiles.Membership, MembershipRolesProfiles"
    config.Item("ApplicationName") = applicationName
    config.Item("writeExceptionsToEventLog") = "true"
    config.Item("RequiresQuestionAndAnswer") = "false"
    config.Item("connectionStringName") = connectionStringName
    Me.Initialize(providerName, config)
  End Sub


  Public Overrides Sub Initialize(name As String, config As System.Collections.Specialized.NameValueCollection)
    If config Is Nothing Then Throw New ArgumentNullException("config")
    ' As in Membership, the connection comes from appSettings under the key named by
    ' connectionStringName and passes through ObscureUser.SetupConnectionString. No IdEscola
    ' setting is read here.
    Dim connection As String = ObscureUser.SetupConnectionString(ConfigurationManager.AppSettings(config.Item("connectionStringName")))
    If String.IsNullOrEmpty(connection) Then Throw New ArgumentException("A conexão à base de dados não foi encontrada nos dados de configuração.", "config")
    If String.IsNullOrEmpty(config("applicationName")) Then Throw New ArgumentException("O nome da aplicação não foi encontrada nos dados de configuração.", "config")
    ApplicationName = config.Item("applicationName")
    Q = New RoleQuerier(DataAccessBase.GetInstance(connection), ApplicationName)

    ' Remove precedes Add because Add would append to an existing empty value instead of replacing
    ' it.
    If String.IsNullOrEmpty(config("description")) Then
      config.Remove("description")
      config.Add("description", "Role Provider for Inovar +AZ")
    End If

    MyBase.Initialize(name, config)
  End Sub

  Private _ApplicationName As String
  Public Overrides Property ApplicationName As String
    Get
      Return _ApplicationName
    End Get
    Set(value As String)
      _ApplicationName = value
    End Set
  End Property

  Public Overrides Sub AddUsersToRoles(usernames() As String, roleNames() As String)
    ' A Nothing value for either array returns silently instead of raising an error.
    If usernames Is Nothing Then Return
    If roleNames Is Nothing Then Return
    Try
      Dim uIds As New List(Of Integer)
      For Each item In usernames
        'Então é mais rápido verificar se existe ou não
        If Q.UserExists(item) Then uIds.Add(Q.GetUserIdByLogin(item))
      Next

      Dim rIds As New List(Of Integer)
      For Each item In roleNames
        ' This calls the provider's own RoleExists, which returns False on a lookup error, so a
        ' role whose check fails is skipped rather than aborting the call.
        If RoleExists(item) Then
          rIds.Add(Q.GetRoleIdByName(item))
        End If
      Next

      ' Every resolved user is paired with every resolved role. For example, 2 known users and
      ' roles A, B and C with C unknown give 2 × 2 = 4 AddUserToRole calls. Repeated names in the
      ' input give repeated ids and repeated calls.
      For Each uid In uIds
        For Each rid In rIds
          Q.AddUserToRole(uid, rid)
        Next
      Next

    Catch ex As Exception
      Tools.WriteToApplicationLog(ex)
      Throw
    End Try
  End Sub

  Public Overrides Sub CreateRole(ByVal roleName As String)
    Try
      Q.CreateRole(roleName)
    Catch ex As Exception
      Tools.WriteToApplicationLog(ex)
      Throw
    End Try

  End Sub

  ''' <summary>
  ''' throwOnPopulatedRole is not used. The result comes from Q.DeleteRole, and any exception gives
  ''' False.
  ''' </summary>
  Public Overrides Function DeleteRole(ByVal roleName As String, ByVal throwOnPopulatedRole As Boolean) As Boolean
    Try
      Return Q.DeleteRole(roleName)
    Catch ex As Exception
      Tools.WriteToApplicationLog(ex)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Follows AddUsersToRoles step for step, with the same null handling and name resolution, but
  ''' calls RemoveUserFromRole for each user-role pair.
  ''' </summary>
  Public Overrides Sub RemoveUsersFromRoles(usernames() As String, roleNames() As String)
    If usernames Is Nothing Then Return
    If roleNames Is Nothing Then Return
    Try
      Dim uIds As New List(Of Integer)
      For Each item In usernames
        'Então é mais rápido verificar se existe ou não
        If Q.UserExists(item) Then uIds.Add(Q.GetUserIdByLogin(item))
      Next

      Dim rIds As New List(Of Integer)
      For Each item In roleNames
        If RoleExists(item) Then
          rIds.Add(Q.GetRoleIdByName(item))
        End If
      Next

      For Each uid In uIds
        For Each rid In rIds
          Q.RemoveUserFromRole(uid, rid)
        Next
      Next

    Catch ex As Exception
      Tools.WriteToApplicationLog(ex)
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' This method and the other array-returning reads return an empty array on failure, so an error
  ''' looks the same as no matches.
  ''' </summary>
  Public Overrides Function FindUsersInRole(ByVal roleName As String, ByVal usernameToMatch As String) As String()
    Try
      Return Q.FindUsersInRole(roleName, usernameToMatch)
    Catch ex As Exception
      Tools.WriteToApplicationLog(ex)
      Return {}
    End Try
  End Function

  Public Overrides Function GetAllRoles() As String()
    Try
      Return Q.RolesAsArray()
    Catch ex As Exception
      Tools.WriteToApplicationLog(ex)
      Return {}
    End Try
  End Function

  Public Overrides Function GetRolesForUser(ByVal username As String) As String()
    Try
      Return Q.GetRolesForUser(username)
    Catch ex As Exception
      Tools.WriteToApplicationLog(ex)
      Return {}
    End Try
  End Function

  Public Overrides Function GetUsersInRole(ByVal roleName As String) As String()
    Try
      Return Q.GetUsersInRole(roleName)
    Catch ex As Exception
      Tools.WriteToApplicationLog(ex)
      Return {}
    End Try
  End Function

  Public Overrides Function IsUserInRole(ByVal username As String, ByVal roleName As String) As Boolean
    Try
      Return Q.IsUserInRole(username, roleName)
    Catch ex As Exception
      Tools.WriteToApplicationLog(ex)
      Return False
    End Try
  End Function

  Public Overrides Function RoleExists(ByVal roleName As String) As Boolean
    Try
      Return Q.RoleExists(roleName)
    Catch ex As Exception
      Tools.WriteToApplicationLog(ex)
      Return False
    End Try
  End Function

End Class
