' Serves as the shared base for the querier classes. It holds the data access object, the
' application id resolved from its name, and the school id, and it offers existence and id lookups
' for logins. These lookups match Login or PK_Utilizador with no school filter, so they see users
' of every school.
Imports System.Data.SqlClient

Friend MustInherit Class QuerierBase
    Protected db As IDataAccess
    Protected appID As Integer
    Protected schoolID As Integer

    ''' <summary>
    ''' Resolves the application name to its PK_Aplicacao once, and throws ArgumentException when
    ''' the name is not in Aplicacao. schoolID is assigned only inside this branch, so a null or
    ''' empty name leaves both appID and schoolID at their default of 0.
    ''' </summary>
    Protected Sub New(dataAccess As IDataAccess, application As String, school As Integer)
        db = dataAccess

        If Not String.IsNullOrEmpty(application) Then
            Using cmd As New SqlCommand("select PK_Aplicacao from Aplicacao where Nome = @p0")
                cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = application
                Dim dt As DataTable = db.GetDataTable(cmd)
                If dt.Rows.Count = 0 Then
                    Throw New ArgumentException(application & " not found in the data store.", "application")
                End If
                appID = db.Pull(Of Integer)(dt, "PK_Aplicacao")
                schoolID = school
            End Using
        End If
    End Sub


    ''' <summary>
    ''' Calls UserExists first so the second select is known to return a row before Pull reads it.
    ''' An unknown login throws ArgumentException.
    ''' </summary>
    Public Function GetUserIdByLogin(login As String) As Integer
        If Not UserExists(login) Then
            Throw New ArgumentException("User '" & login & "' not found.", "login")
        End If
        Using cmd As New SqlCommand("select PK_Utilizador from Utilizador where Login = @p0")
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = login
            Dim dt As DataTable = db.GetDataTable(cmd)
            Return db.Pull(Of Integer)(dt, "PK_Utilizador")
        End Using
    End Function


    ''' <summary>
    ''' Returns True when any row in any school has this login.
    ''' </summary>
    Public Function UserExists(login As String) As Boolean
        Using cmd As New SqlCommand("select PK_Utilizador from Utilizador where Login = @p0")
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.VarChar)).Value = login
            Return db.GetDataTable(cmd).Rows.Count > 0
        End Using
    End Function


    Public Function UserExists(loginId As Integer) As Boolean
        Using cmd As New SqlCommand("select PK_Utilizador from Utilizador where PK_Utilizador = @p0")
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.Int)).Value = loginId
            Return db.GetDataTable(cmd).Rows.Count > 0
        End Using
    End Function

End Class
