' Implements an ASP.NET MembershipProvider that forwards account operations to a MembershipQuerier
' built once in Initialize from app settings. Initialize must run first, either from configuration
' or through the three-argument constructor, because every operation goes through the field Q that
' it assigns. Most overrides wrap their call in Try/Catch, log with Tools.WriteToApplicationLog,
' and return a neutral result (False, an empty string, an empty collection or Nothing). CreateUser
' and UpdateUser instead log and rethrow. Password reset, unlock and question-and-answer features
' return fixed values.
Imports System.Configuration
Imports System.Web.Security
Imports MembershipRolesProfiles.RGPD

Partial Public Class Membership
  Inherits System.Web.Security.MembershipProvider


  ''' <summary>
  ''' The provider model creates the instance through this parameterless constructor and then calls
  ''' Initialize separately.
  ''' </summary>
  Sub New()

  End Sub


  ''' <summary>
  ''' Builds the settings that configuration would normally supply and initializes at once, so the
  ''' instance is ready on return. The keys use mixed case, but NameValueCollection lookups ignore
  ''' case, so Initialize still finds ApplicationName under the key applicationName.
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
    ' connectionStringName is a key into appSettings, not into the connectionStrings section, and
    ' its value goes through ObscureUser.SetupConnectionString before use.
    Dim connection As String = ObscureUser.SetupConnectionString(ConfigurationManager.AppSettings(config.Item("connectionStringName")))

    Dim idEscolaConfig As String = ConfigurationManager.AppSettings("IdEscola")

    ' A missing or empty IdEscola setting defaults to 1. A non-numeric value makes the CInt below
    ' throw, and Initialize fails.
    If String.IsNullOrEmpty(idEscolaConfig) Then idEscolaConfig = "1"


    If String.IsNullOrEmpty(connection) Then Throw New ArgumentException("A conexão à base de dados não foi encontrada nos dados de configuração.", "config")
    If String.IsNullOrEmpty(config("applicationName")) Then Throw New ArgumentException("O nome da aplicação não foi encontrada nos dados de configuração.", "config")
    Me.ApplicationName = config.Item("applicationName")
    Me.Q = New MembershipQuerier(DataAccessBase.GetInstance(connection), ApplicationName, CInt(idEscolaConfig))

    ' Remove comes before Add because NameValueCollection.Add appends to an existing key's value
    ' instead of replacing it.
    If String.IsNullOrEmpty(config("description")) Then
      config.Remove("description")
      config.Add("description", "Membership Provider for Inovar +AZ")
    End If

    ' The base call comes last so the default description is already in place.
    ' ProviderBase.Initialize throws if it is called a second time on the same instance.
    MyBase.Initialize(name, config)
  End Sub

  Public Overrides Property ApplicationName As String

  ''' <summary>
  ''' The only failure signal from Q is an exception. Any exception is logged and becomes False;
  ''' otherwise the result is True.
  ''' </summary>
  Public Overrides Function ChangePassword(ByVal username As String, ByVal oldPassword As String, ByVal newPassword As String) As Boolean
    Try
      Me.Q.ChangePassword(username, oldPassword, newPassword)
    Catch ex As Exception
      Tools.WriteToApplicationLog(ex)
      Return False
    End Try
    Return True
  End Function

  Public Overrides Function ChangePasswordQuestionAndAnswer(ByVal username As String, ByVal password As String, ByVal newPasswordQuestion As String, ByVal newPasswordAnswer As String) As Boolean
    Return False
  End Function

  ''' <summary>
  ''' Only username, password and email reach the querier; the question, answer, approval flag and
  ''' provider key are ignored. The trim check runs outside the Try, so a padded name such as "
  ''' user1" throws ArgumentException without being logged.
  ''' </summary>
  Public Overrides Function CreateUser(ByVal username As String, ByVal password As String, ByVal email As String, ByVal passwordQuestion As String, ByVal passwordAnswer As String, ByVal isApproved As Boolean, ByVal providerUserKey As Object, ByRef status As System.Web.Security.MembershipCreateStatus) As System.Web.Security.MembershipUser
    If Not username = username.Trim Then Throw New ArgumentException("A login do utilizador não pode começar nem acabar com espaço.", "username")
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
  Public Overrides ReadOnly Property EnablePasswordReset As Boolean
    Get
      Return False
    End Get
  End Property

  Public Overrides ReadOnly Property EnablePasswordRetrieval As Boolean
    Get
      Return False
    End Get
  End Property

  ''' <summary>
  ''' On failure an empty collection is returned, and totalRecords keeps whatever value it held when
  ''' the exception occurred.
  ''' </summary>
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

  ''' <summary>
  ''' answer is ignored. The result comes straight from Q.GetPassword, and an error yields an empty
  ''' string.
  ''' </summary>
  Public Overrides Function GetPassword(ByVal username As String, ByVal answer As String) As String
    Try
      Return Q.GetPassword(username)
    Catch ex As Exception
      Tools.WriteToApplicationLog(ex)
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' The CInt conversion sits inside the Try, so a key that cannot convert to Integer is logged and
  ''' yields Nothing, like any other lookup failure.
  ''' </summary>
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

  ''' <summary>
  ''' This property and the policy properties below return constants: 3 attempts, an attempt window
  ''' of 3, a minimum length of 8, no required symbols, and no strength expression.
  ''' </summary>
  Public Overrides ReadOnly Property MaxInvalidPasswordAttempts As Integer
    Get
      Return 3
    End Get
  End Property

  Public Overrides ReadOnly Property MinRequiredNonAlphanumericCharacters As Integer
    Get
      Return 0
    End Get
  End Property

  Public Overrides ReadOnly Property MinRequiredPasswordLength As Integer
    Get
      Return 8
    End Get
  End Property

  Public Overrides ReadOnly Property PasswordAttemptWindow As Integer
    Get
      Return 3
    End Get
  End Property

  Public Overrides ReadOnly Property PasswordFormat As System.Web.Security.MembershipPasswordFormat
    Get
      Return System.Web.Security.MembershipPasswordFormat.Clear
    End Get
  End Property

  Public Overrides ReadOnly Property PasswordStrengthRegularExpression As String
    Get
      Return ""
    End Get
  End Property

  Public Overrides ReadOnly Property RequiresQuestionAndAnswer As Boolean
    Get
      Return False
    End Get
  End Property

  Public Overrides ReadOnly Property RequiresUniqueEmail As Boolean
    Get
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Q is assigned only in Initialize. Until then, every Try-wrapped member logs the resulting
  ''' exception and returns its fallback value.
  ''' </summary>
  Private Q As MembershipQuerier

  Public Overrides Function ResetPassword(ByVal username As String, ByVal answer As String) As String
    Return ""
  End Function

  Public Overrides Function UnlockUser(ByVal userName As String) As Boolean
    Return False
  End Function

  ''' <summary>
  ''' A Nothing user, or a name with leading or trailing spaces, throws before the Try and is not
  ''' logged. Errors from the querier are logged and rethrown.
  ''' </summary>
  Public Overrides Sub UpdateUser(ByVal user As System.Web.Security.MembershipUser)
    If Not user.UserName = user.UserName.Trim Then Throw New ArgumentException("A login do utilizador não pode começar nem acabar com espaço.", "username")
    Try
      Q.UpdateUser(user)
    Catch ex As Exception
      Tools.WriteToApplicationLog(ex)
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Errors and rejected credentials both produce False, so a caller cannot tell them apart.
  ''' </summary>
  Public Overrides Function ValidateUser(ByVal username As String, ByVal password As String) As Boolean
    Try
      Return Q.UserIsValid(username, password)
    Catch ex As Exception
      Tools.WriteToApplicationLog(ex)
      Return False
    End Try
  End Function

End Class
