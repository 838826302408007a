' Defines a fixed set of search kinds, each pairing an ID, a DBColumnName and a display Descricao.
' Both constructors are private, so callers choose among the six shared instances or take them
' together from AllAsList.
Namespace RGPD
Public Class RGPD_TipoPesquisa


    Public Shared BI As New RGPD_TipoPesquisa(1, "BI", "Cartão de Cidadão")
    Public Shared NIF As New RGPD_TipoPesquisa(2, "NIF", "NIF")
    Public Shared Nome As New RGPD_TipoPesquisa(3, "Nome", "Nome completo")
    Public Shared Cedula As New RGPD_TipoPesquisa(4, "Cedula", "Cédula")
    Public Shared Passaporte As New RGPD_TipoPesquisa(5, "Passaporte", "Passaporte")
    ''' <summary>
    ''' DBColumnName here is "LoginUtilizador", not the field name Login.
    ''' </summary>
    Public Shared Login As New RGPD_TipoPesquisa(6, "LoginUtilizador", "Login")

    Public ReadOnly Property DBColumnName As String = ""
    Public ReadOnly Property Descricao As String = ""
    Public ReadOnly Property ID As Integer = 0


    Private Sub New()
    End Sub

    Private Sub New(ByVal id As Integer, ByVal dbColumnName As String, ByVal descricao As String)
        Me.ID = id
        Me.DBColumnName = dbColumnName
        Me.Descricao = descricao
    End Sub


    ''' <summary>
    ''' Builds a new list on each call, in an order that differs from ID order: the IDs come out as
    ''' 1, 2, 3, 6, 4, 5.
    ''' </summary>
    Public Shared Function AllAsList() As List(Of RGPD_TipoPesquisa)
        Return {RGPD_TipoPesquisa.BI,
                RGPD_TipoPesquisa.NIF,
                RGPD_TipoPesquisa.Nome,
                RGPD_TipoPesquisa.Login,
                RGPD_TipoPesquisa.Cedula,
                RGPD_TipoPesquisa.Passaporte
                }.ToList()
    End Function

End Class
End Namespace
