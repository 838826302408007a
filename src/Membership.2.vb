Imports System.Configuration.Provider
Imports System.Collections.Specialized
Imports System.Web
Imports System.Web.Security
Imports System.Configuration
Imports System.Data.SqlClient

Public Class Membership
    Inherits MembershipProvider

    Public Sub New()

    End Sub

    Public Sub New(ByVal providerName As String, ByVal applicationName As String, ByVal connectionStringName As String)
        Dim config As New NameValueCollection
        config.Set("name", providerName)
        config.Set("Type", "MembershipRolesProfiles.Membership, MembershipRolesProfiles")
        config.Set("ApplicationName", applicationName)
        config.Set("writeExceptionsToEventLog", "true")
        config.Set("RequiresQuestionAndAnswer", "false")
        config.Set("connectionStringName", connectionStringName)
        Initialize(providerName, config)
    End Sub

    Public Overrides Sub Initialize(ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection)
        If config Is Nothing Then
            Throw New ArgumentNullException("config")
        End If

        Dim conString As String = ConfigurationManager.AppSettings(config("connectionStringName"))
        Dim idEscola As String = ConfigurationManager.AppSettings("IdEscola")

        If String.IsNullOrEmpty(idEscola) Then idEscola = "1"

        If String.IsNullOrEmpty(conString) Then
            Throw New System.ArgumentException("A conexão à base de dados não foi encontrada nos dados de configuração.", "config")
        End If

        If String.IsNullOrEmpty(config("applicationName")) Then
            Throw New System.ArgumentException("O nome da aplicação não foi encontrada nos dados de configuração.", "config")
        End If

        ApplicationName = config("applicationName")

        Q = New Querier.MembershipQuerier(DataAccess.DataAccessBase.GetInstance(conString), ApplicationName, CInt(idEscola))
        If String.IsNullOrEmpty(config("description")) Then
            config.Remove("description")
            config.Add("description", "Membership Provider for Galmelio +AZ")
        End If
        MyBase.Initialize(name, config)
    End Sub

    Public Overrides Property ApplicationName() As String

    Public Overrides Function ChangePassword(ByVal username As String, ByVal oldPassword As String, ByVal newPassword As String) As Boolean
        Try
            Q.ChangePassword(username, oldPassword, newPassword)
        Catch ex As Exception
            Tools.WriteToApplicationLog(ex)
            Return False
        End Try
        Return True
    End Function

    Public Overrides Function ChangePasswordQuestionAndAnswer(ByVal username As String, ByVal password As String, ByVal newPasswordQuestion As String, ByVal newPasswordAnswer As String) As Boolean
        Return Nothing
    End Function

    Public Overrides Function CreateUser(ByVal username As String, ByVal password As String, ByVal email As String, ByVal passwordQuestion As String, ByVal passwordAnswer As String, ByVal isApproved As Boolean, ByVal providerUserKey As Object, ByRef status As System.Web.Security.MembershipCreateStatus) As System.Web.Security.MembershipUser

        If username <> username.Trim Then
            Throw New ArgumentException("A login do utilizador não pode começar nem acabar com espaço.", "username")
        End If

        Try
            Return Q.CreateUser(username, password, email)
        Catch ex As Exception
            Tools.WriteToApplicationLog(ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' apaga o user da base de dados
    ''' </summary>
    ''' <param name="deleteAllRelatedData">não é usado</param>
    Public Overrides Function DeleteUser(ByVal username As String, ByVal deleteAllRelatedData As Boolean) As Boolean
        Try
            Q.DeleteUser(username)
            Return True
        Catch ex As Exception
            Tools.WriteToApplicationLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' não é usado
    ''' </summary>
    Public Overrides ReadOnly Property EnablePasswordReset() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property EnablePasswordRetrieval() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function FindUsersByEmail(ByVal emailToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As System.Web.Security.MembershipUserCollection
        Try
            Return Q.FindUsersByEmail(emailToMatch, pageIndex, pageSize, totalRecords)
        Catch ex As Exception
            Tools.WriteToApplicationLog(ex)
            Return New MembershipUserCollection
        End Try
    End Function

    Public Overrides Function FindUsersByName(ByVal usernameToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As System.Web.Security.MembershipUserCollection
        Try
            Return Q.FindUsersByName(usernameToMatch, pageIndex, pageSize, totalRecords)
        Catch ex As Exception
            Tools.WriteToApplicationLog(ex)
            Return New MembershipUserCollection
        End Try
    End Function

    Public Overrides Function GetAllUsers(ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As System.Web.Security.MembershipUserCollection
        Try
            Return Q.GetAllUsers(pageIndex, pageSize, totalRecords)
        Catch ex As Exception
            Tools.WriteToApplicationLog(ex)
            Return New MembershipUserCollection
        End Try
    End Function

    Public Overrides Function GetNumberOfUsersOnline() As Integer
        Return 0
    End Function

    Public Overrides Function GetPassword(ByVal username As String, ByVal answer As String) As String
        Try
            Return Q.GetPassword(username)
        Catch ex As Exception
            Tools.WriteToApplicationLog(ex)
            Return ""
        End Try
    End Function

    Public Overrides Function GetUser(ByVal providerUserKey As Object, ByVal userIsOnline As Boolean) As System.Web.Security.MembershipUser
        Try
            Return Q.GetUser(CInt(providerUserKey))
        Catch ex As Exception
            Tools.WriteToApplicationLog(ex)
            Return Nothing
        End Try
    End Function

    Public Overrides Function GetUser(ByVal username As String, ByVal userIsOnline As Boolean) As System.Web.Security.MembershipUser
        Try
            Return Q.GetUser(username)
        Catch ex As Exception
            Tools.WriteToApplicationLog(ex)
            Return Nothing
        End Try
    End Function

    Public Overrides Function GetUserNameByEmail(ByVal email As String) As String
        Try
            Return Q.GetUserNameByEmail(email)
        Catch ex As Exception
            Tools.WriteToApplicationLog(ex)
            Return ""
        End Try
    End Function

    Public Overrides ReadOnly Property MaxInvalidPasswordAttempts() As Integer
        Get
            Return 3
        End Get
    End Property

    Public Overrides ReadOnly Property MinRequiredNonAlphanumericCharacters() As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property MinRequiredPasswordLength() As Integer
        Get
            Return 8
        End Get
    End Property

    Public Overrides ReadOnly Property PasswordAttemptWindow() As Integer
        Get
            Return 3
        End Get
    End Property

    Public Overrides ReadOnly Property PasswordFormat() As System.Web.Security.MembershipPasswordFormat
        Get
            Return MembershipPasswordFormat.Clear
        End Get
    End Property

    Public Overrides ReadOnly Property PasswordStrengthRegularExpression() As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property RequiresQuestionAndAnswer() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property RequiresUniqueEmail() As Boolean
        Get
            Return False
        End Get
    End Property

    Private Q As Querier.MembershipQuerier

    Public Overrides Function ResetPassword(ByVal username As String, ByVal answer As String) As String
        Return ""
    End Function

    Public Overrides Function UnlockUser(ByVal userName As String) As Boolean
        Return False
    End Function

    Public Overrides Sub UpdateUser(ByVal user As System.Web.Security.MembershipUser)

        If user.UserName <> user.UserName.Trim Then
            Throw New ArgumentException("A login do utilizador não pode começar nem acabar com espaço.", "username")
        End If

        Try
            Q.UpdateUser(user)
        Catch ex As Exception
            Tools.WriteToApplicationLog(ex)
        End Try
    End Sub

    Public Overrides Function ValidateUser(ByVal username As String, ByVal password As String) As Boolean
        Try
            Return Q.UserIsValid(username, password)
        Catch ex As Exception
            Tools.WriteToApplicationLog(ex)
            Return False
        End Try
    End Function

End Class
