' Declares the Friend set of user-account operations: lookups by id, name or e-mail, paged listing
' and searches, a credential check, and create, update, delete, login and password changes.
' Results use the System.Web.Security MembershipUser types directly.
Imports System.Web.Security


Friend Interface IMembershipQuerier

  Function GetUserNameByEmail(ByVal email As String) As String

  Function GetUser(ByVal id As Integer) As MembershipUser

  Function GetPassword(ByVal userName As String) As String

  Function GetUser(ByVal userName As String) As MembershipUser

  ''' <summary>
  ''' The paged members take totalRecords ByRef, so the implementation can write a count back to the
  ''' caller alongside the returned collection.
  ''' </summary>
  Function GetAllUsers(ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection

  Function CreateUser(ByVal userName As String, ByVal password As String, ByVal email As String) As MembershipUser

  Function UserIsValid(ByVal userName As String, ByVal password As String) As Boolean

  Function FindUsersByEmail(ByVal email As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection

  Function FindUsersByName(ByVal userName As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection

  Sub DeleteUser(ByVal userName As String)

  Sub UpdateUser(ByVal user As MembershipUser)

  Sub ChangeLogin(ByVal oldLogin As String, ByVal newLogin As String)

  Sub ChangePassword(ByVal user As String, ByVal oldPassword As String, ByVal newPassword As String)

End Interface
