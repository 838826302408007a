' Tests UtilizadorHistorico against the database. Each call writes one HistoricoUtilizador row,
' which Rows reads back in insertion order, and an instance without a connection string writes
' nothing. Each test uses its own FK_Utilizador value to keep its rows apart from the other
' test's.
Imports System.Data.SqlClient

<Collection("Web application")>
Public Class UtilizadorHistoricoTests

    ''' <summary>
    ''' Returns the rows for one FK_Utilizador ordered by primary key, each row being its selected
    ''' columns joined with "|"; a null column becomes empty text.
    ''' </summary>
    Private Shared Function Rows(fkUtilizador As Integer) As List(Of String)
        Using cnn As New SqlConnection(Connection), cmd As New SqlCommand("select TipoHistorico, Propriedade, Oldvalue, NewValue, FKUser, IPUser from HistoricoUtilizador where FK_Utilizador = @p0 order by PK_HistoricoUtilizador", cnn)
            cmd.Parameters.Add(New SqlParameter("@p0", SqlDbType.Int)).Value = fkUtilizador
            cnn.Open()
            Dim result As New List(Of String)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    result.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader(i).ToString())))
                End While
            End Using
            Return result
        End Using
    End Function

    <Fact>
    Public Sub EachCallWritesOneRow()
        Dim historico As New UtilizadorHistorico(Connection, "Testes")
        historico.Login(1, "10.0.0.1", "ana", 501)
        historico.PerfilAdicionado(1, "10.0.0.1", "Alunos", 501)
        historico.PerfilRemovido(1, "10.0.0.1", "Alunos", 501)
        historico.PassWordAlterada(1, "10.0.0.1", 501)
        historico.LoginAlterado(1, "10.0.0.1", "ana", "ana", "ana.silva", 501)
        historico.PropriedadeAtualizada(1, "10.0.0.1", "Email", "a@escola.pt", "b@escola.pt", 501)
        ' Each expected row reads type, property, old value, new value, acting user and IP.
        ' PerfilAdicionado has no old value, PerfilRemovido has no new value, and a password
        ' change has neither.
        Assert.Equal({
            "LoginAtribuido|Login||ana|1|10.0.0.1",
            "PerfilAdicionado|Perfil||Alunos|1|10.0.0.1",
            "PerfilRemovido|Perfil|Alunos||1|10.0.0.1",
            "PasswordAlterada|Password|||1|10.0.0.1",
            "LoginAlterado|Login|ana|ana.silva|1|10.0.0.1",
            "PropriedadeAlterada|Email|a@escola.pt|b@escola.pt|1|10.0.0.1"}, Rows(501))
    End Sub

    <Fact>
    Public Sub WithoutAConnectionNothingIsWritten()
        ' With Nothing as the connection string, Login must not throw and no row is written for
        ' 502.
        Dim historico As New UtilizadorHistorico(Nothing, "Testes")
        historico.Login(1, "10.0.0.1", "ana", 502)
        Assert.Empty(Rows(502))
    End Sub

End Class
