' Records audit rows in the HistoricoUtilizador table when a user's login, profiles, password or a
' property change. UtilizadorHistorico is the public entry point: its constructor builds a
' UtilizadorHistoricoQuerier only when both the connection string and the application name are
' non-empty, and it enables logging only if the table exists. Each public Sub forwards to a
' matching querier method with a fixed type string, and every querier method funnels into
' GuardaValor, which inserts one row. While logging is disabled, every call does nothing.
Imports System.Data.SqlClient

Public Class UtilizadorHistorico

    ''' <summary>
    ''' Stays False unless the querier was built and TableExist found the table; every public Sub
    ''' checks it, which also keeps Q from being used while it is Nothing.
    ''' </summary>
    Private _Inicializado As Boolean
    Private Q As UtilizadorHistoricoQuerier

    ''' <summary>
    ''' Member names match the Tipo strings that the public Subs pass, which are stored as text in
    ''' the TipoHistorico column.
    ''' </summary>
    Public Enum TipoHistorico
        LoginAlterado
        LoginAtribuido
        PerfilAdicionado
        PerfilRemovido
        PropriedadeAlterada
        PasswordAlterada
    End Enum

    Private Property Inicializado As Boolean
        Get
            Return _Inicializado
        End Get
        Set(value As Boolean)
            _Inicializado = value
        End Set
    End Property

    Sub New(ByVal cnn As String, ByVal ApplicationName As String)

        Inicializado = False
        If (Not String.IsNullOrEmpty(cnn)) AndAlso (Not String.IsNullOrEmpty(ApplicationName)) Then
            Q = New UtilizadorHistoricoQuerier(DataAccessBase.GetInstance(cnn), ApplicationName)
            Inicializado = Q.TableExist
        End If

    End Sub


    Sub Login(ByVal FKUser As Integer, ByVal IPUser As String, ByVal login As String, ByVal FK_Utilizador As Integer)
        If Inicializado Then Q.LoginAtribuido(FKUser, IPUser, "LoginAtribuido", login, FK_Utilizador)
    End Sub
    Sub PerfilAdicionado(ByVal FKUser As Integer, ByVal IPUser As String, ByVal perfil As String, ByVal FK_Utilizador As Integer)
        If Inicializado Then Q.PerfilAdicionado(FKUser, IPUser, "PerfilAdicionado", perfil, FK_Utilizador)
    End Sub

    Sub PerfilRemovido(ByVal FKUser As Integer, ByVal IPUser As String, ByVal perfil As String, ByVal FK_Utilizador As Integer)
        If Inicializado Then Q.PerfilRemovido(FKUser, IPUser, "PerfilRemovido", perfil, FK_Utilizador)
    End Sub

    Sub PassWordAlterada(ByVal FKUser As Integer, ByVal IPUser As String, ByVal FK_Utilizador As Integer)
        If Inicializado Then Q.PasswordAlterada(FKUser, IPUser, "PasswordAlterada", FK_Utilizador)
    End Sub

    Sub LoginAlterado(ByVal FKUser As Integer, ByVal IPUser As String, ByVal loginAntigo As String, antigoLogin As String, novoLogin As String, ByVal FK_Utilizador As Integer)
        If Inicializado Then Q.LoginAlterado(FKUser, IPUser, "LoginAlterado", antigoLogin, novoLogin, FK_Utilizador)
    End Sub

    ''' <summary>
    ''' The stored type is PropriedadeAlterada rather than the method name, which keeps it equal to
    ''' the enum member.
    ''' </summary>
    Sub PropriedadeAtualizada(ByVal FKUser As Integer, ByVal IPUser As String, ByVal propriedade As String, ByVal valorAntigo As String, novoValor As String, ByVal FK_Utilizador As Integer)
        If Inicializado Then Q.PropriedadeAtualizada(FKUser, IPUser, "PropriedadeAlterada", propriedade, valorAntigo, novoValor, FK_Utilizador)
    End Sub

End Class

Friend Class UtilizadorHistoricoQuerier
    Inherits QuerierBase

    Public Sub New(ByVal dataAccess As IDataAccess, ByVal application As String)
        MyBase.New(dataAccess, application, 0)
    End Sub

    ''' <summary>
    ''' Matches the table name in any schema of the connected database; a missing table yields zero
    ''' rows and leaves history disabled.
    ''' </summary>
    Friend Function TableExist() As Boolean
        Dim cmdText As String = "
    SELECT 1
    FROM INFORMATION_SCHEMA.TABLES
    WHERE TABLE_NAME = 'HistoricoUtilizador'"

        Dim cmd As New SqlCommand(cmdText)
        Dim tbl As DataTable = db.GetDataTable(cmd)

        Return tbl.Rows.Count > 0
    End Function
    Friend Sub LoginAtribuido(ByVal FKUser As Integer, ByVal IPUser As String, ByVal Tipo As String, ByVal login As String, FKUtilizador As Integer)
        ' An assignment records an empty old value and the login as the new value;
        ' PerfilAdicionado and PerfilRemovido follow the same pattern, putting the profile in the
        ' new or old slot respectively.
        GuardaValor(FKUser, IPUser, Tipo, "Login", "", login, FKUtilizador)
    End Sub

    Friend Sub LoginAlterado(ByVal FKUser As Integer, ByVal IPUser As String, ByVal Tipo As String, ByVal antigoLogin As String, novoLogin As String, FKUtilizador As Integer)
        GuardaValor(FKUser, IPUser, Tipo, "Login", antigoLogin, novoLogin, FKUtilizador)
    End Sub

    ''' <summary>
    ''' Quando são atribuidos perfis ao utilizador
    ''' </summary>
    Friend Sub PerfilAdicionado(ByVal FKUser As Integer, ByVal IPUser As String, ByVal Tipo As String, ByVal perfil As String, FKUtilizador As Integer)
        GuardaValor(FKUser, IPUser, Tipo, "Perfil", "", perfil, FKUtilizador)
    End Sub
    ''' <summary>
    ''' Quando são desatribuidos perfis ao utilizador
    ''' </summary>
    Friend Sub PerfilRemovido(ByVal FKUser As Integer, ByVal IPUser As String, ByVal Tipo As String, ByVal perfil As String, FKUtilizador As Integer)
        GuardaValor(FKUser, IPUser, Tipo, "Perfil", perfil, "", FKUtilizador)
    End Sub

    ''' <summary>
    ''' Quando é alterada a password
    ''' </summary>
    Friend Sub PasswordAlterada(ByVal FKUser As Integer, ByVal IPUser As String, ByVal Tipo As String, FKUtilizador As Integer)
        ' Both values are empty, so the row records only that a change happened and never any
        ' password text.
        GuardaValor(FKUser, IPUser, Tipo, "Password", "", "", FKUtilizador)
    End Sub


    Friend Sub PropriedadeAtualizada(ByVal FKUser As Integer, ByVal IPUser As String, ByVal Tipo As String, ByVal propriedade As String, ByVal valorAntigo As String, novoValor As String, FkUtilizador As Integer)
        GuardaValor(FKUser, IPUser, Tipo, propriedade, valorAntigo, novoValor, FkUtilizador)
    End Sub

    Friend Sub GuardaValor(ByVal FKUser As Integer, ByVal IPUser As String, ByVal Tipo As String, ByVal propriedade As String, ByVal valorAntigo As String, novoValor As String, FkUtilizador As Integer)
        ' @p3 maps to NewValue and @p4 to Oldvalue, so the parameters below list novoValor before
        ' valorAntigo to match the column order.
        Using cmd As New SqlCommand("insert into HistoricoUtilizador (Data, TipoHistorico, Propriedade, NewValue, Oldvalue, FKUser, IPUser, FK_Utilizador) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)")
            ' SqlDbType.Date keeps only the day, so rows written at different times on the same
            ' day store the same Data value.
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.Date)).Value = Now.Date
            cmd.Parameters.Add(New SqlParameter("@p1", SqlDbType.NVarChar)).Value = Tipo
            cmd.Parameters.Add(New SqlParameter("@p2", SqlDbType.NVarChar)).Value = propriedade
            cmd.Parameters.Add(New SqlParameter("@p3", SqlDbType.NVarChar)).Value = novoValor
            cmd.Parameters.Add(New SqlParameter("@p4", SqlDbType.NVarChar)).Value = valorAntigo
            cmd.Parameters.Add(New SqlParameter("@p5", SqlDbType.Int)).Value = FKUser
            cmd.Parameters.Add(New SqlParameter("@p6", SqlDbType.NVarChar)).Value = IPUser
            cmd.Parameters.Add(New SqlParameter("@p7", SqlDbType.Int)).Value = FkUtilizador

            ' Exactly one row is inserted per call, and no result is returned or checked here.
            db.Execute(cmd)
        End Using
    End Sub

End Class
