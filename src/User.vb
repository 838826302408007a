''' <summary>
''' Uma classe que extende a <see cref="MembershipUser"></see>para conter informação adicional.
''' </summary>
Public Class User
  Inherits System.Web.Security.MembershipUser

  ''' <summary>
  ''' An extra Integer stored alongside the standard MembershipUser fields. The constructor fills
  ''' it, and the public setter lets it change later.
  ''' </summary>
  Public Property Escola As Integer


  Public Sub New(ByVal providerName As String,
                 ByVal userName As String,
                 ByVal providerUserKey As Object,
                 ByVal email As String,
                 ByVal passwordQuestion As String,
                 ByVal comment As String,
                 ByVal isApproved As Boolean,
                 ByVal isLockedOut As Boolean,
                 ByVal creationDate As Date,
                 ByVal lastLogOnDate As Date,
                 ByVal lastActivityDate As Date,
                 ByVal lastPasswordChangedDate As Date,
                 ByVal lastLockedOutDate As Date,
                 ByVal escola As Integer)

    ' All standard fields go to the base constructor. It requires providerName to name a provider
    ' registered in Membership.Providers and throws ArgumentException otherwise.
    MyBase.New(providerName, userName, providerUserKey, email, passwordQuestion, comment, isApproved, isLockedOut, creationDate, lastLogOnDate, lastActivityDate, lastPasswordChangedDate, lastLockedOutDate)

    Me.Escola = escola
  End Sub

End Class
