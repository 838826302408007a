' Unit tests of the RGPD classes that need no database. They cover RGPD_LOG_Entidade's string
' form, its identifier check and Clone; RGPD_Log's sorted details, Clone and first titular; and
' the fixed list from RGPD_TipoPesquisa.AllAsList. The Entidade helper builds one entity with id
' 7, document "doc", a login, extra data and origin 2, varying only the nome and the NIF.
Imports MembershipRolesProfiles.RGPD

Public Class RgpdTests

    Private Shared Function Entidade(nome As String, nif As String) As RGPD_LOG_Entidade
        Return New RGPD_LOG_Entidade(7, nome, nif, "", Nothing, "", "doc", 3, "ana", "extra", 2)
    End Function

    <Fact>
    Public Sub ToSimpleStringShowsNomeThenTheFilledIdentifiers()
        ' Empty identifiers are left out, so only nome, NIF and Login appear, in that order.
        Assert.Equal("Ana, NIF: 123, Login: ana", Entidade("Ana", "123").ToSimpleString())
    End Sub

    <Fact>
    Public Sub TemDadosIdentificadoresIgnoresExtraDataAndIds()
        Assert.True(Entidade("", "123").TemDadosIdentificadores())
        ' An entity that holds only extra data, ids and origin has no identifying data.
        Dim soExtra As New RGPD_LOG_Entidade(7, "", "", "", "", "", "", 3, "", "extra", 2)
        Assert.False(soExtra.TemDadosIdentificadores())
    End Sub

    <Fact>
    Public Sub EntidadeCloneChangesOnlyIdReferenciaOriginal()
        Dim copia As RGPD_LOG_Entidade = Entidade("Ana", "123").Clone(99)
        Assert.Equal(99, copia.IdReferenciaOriginal)
        Assert.Equal(7, copia.Id)
        Assert.Equal("Ana, NIF: 123, Login: ana", copia.ToSimpleString())
        Assert.Equal("doc", copia.OutroDocIdent)
        Assert.Equal(2, copia.BdOrigem)
    End Sub

    <Fact>
    Public Sub GetDetalhesAsStringSortsTheDetails()
        ' Details given as b, c, a come back sorted and joined with commas. After
        ' SetDetalhes(Nothing) the result is an empty string instead of an error.
        Dim log As New RGPD_Log(1, "ip", Now, "m", "v", Entidade("Ana", "1"), Nothing, New List(Of String) From {"b", "c", "a"})
        Assert.Equal("a,b,c", log.GetDetalhesAsString())
        log.SetDetalhes(Nothing)
        Assert.Equal("", log.GetDetalhesAsString())
    End Sub

    <Fact>
    Public Sub LogCloneKeepsEverythingButVistaDetalhesAndHash()
        Dim log As New RGPD_Log(5, "ip", New Date(2020, 1, 2), "m", "v", Entidade("Ana", "1"), Nothing, New List(Of String) From {"x"})
        log.Hash = "h"
        Dim copia As RGPD_Log = log.Clone("outra")
        Assert.Equal("outra", copia.Vista)
        Assert.Equal(5, copia.Id)
        Assert.Equal(New Date(2020, 1, 2), copia.Data)
        ' Clone shares the same Detalhes and EntidadesTitulares lists instead of copying them,
        ' takes the new Vista and leaves Hash unset.
        Assert.Same(log.Detalhes, copia.Detalhes)
        Assert.Same(log.EntidadesTitulares, copia.EntidadesTitulares)
        Assert.Null(copia.Hash)
    End Sub

    <Fact>
    Public Sub GetFirstEntidadeTitularIsNothingWithoutTitulares()
        Dim titular As RGPD_LOG_Entidade = Entidade("Ana", "1")
        Dim log As New RGPD_Log("ip", "m", "v", New List(Of RGPD_LOG_Entidade) From {titular, Entidade("Rui", "2")}, Nothing)
        Assert.Same(titular, log.GetFirstEntidadeTitular())
        log.EntidadesTitulares = Nothing
        Assert.Null(log.GetFirstEntidadeTitular())
    End Sub

    <Fact>
    Public Sub AllAsListGivesTheSixSearchTypesInANewList()
        Dim tipos As List(Of RGPD_TipoPesquisa) = RGPD_TipoPesquisa.AllAsList()
        ' The IDs come in the order 1, 2, 3, 6, 4, 5, so index 3 holds ID 6, whose column is
        ' LoginUtilizador. Clearing the returned list leaves six entries for the next call, so
        ' each call gives a new list.
        Assert.Equal({1, 2, 3, 6, 4, 5}, tipos.Select(Function(t) t.ID))
        Assert.Equal("LoginUtilizador", tipos(3).DBColumnName)
        tipos.Clear()
        Assert.Equal(6, RGPD_TipoPesquisa.AllAsList().Count)
    End Sub

End Class
