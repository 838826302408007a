' Represents one logged access: the IP, timestamp, Modulo and Vista, the list of titular entities
' whose data was involved, the acting user entity, a list of detail strings and a Hash. Every
' constructor ends in the eight-argument one. The shortest constructor stamps the record with Now
' and an empty detail list, and another wraps a single titular into a list. Clone copies a record
' under a different Vista, sharing the entity objects and list with the source. No code here
' assigns Hash.
Namespace RGPD

Public Class RGPD_Log

    Public Sub New(ByVal ip As String, ByVal modulo As String, ByVal vista As String, ByVal entTitulares As List(Of RGPD_LOG_Entidade), ByVal entUtilizador As RGPD_LOG_Entidade)
        ' Now is local machine time taken at construction; SetData can replace it later.
        Me.New(0, ip, Now, modulo, vista, entTitulares, entUtilizador, New List(Of String))
    End Sub

    Public Sub New(ByVal id As Integer, ByVal ip As String, ByVal data As DateTime, ByVal modulo As String, ByVal vista As String, ByVal entTitular As RGPD_LOG_Entidade, ByVal entUtilizador As RGPD_LOG_Entidade, ByVal detalhes As List(Of String))
        ' A Nothing entTitular still yields a one-element list, so the list is non-empty while
        ' GetFirstEntidadeTitular returns Nothing.
        Me.New(id, ip, data, modulo, vista, {entTitular}.ToList(), entUtilizador, detalhes)
    End Sub

    Public Sub New(ByVal ip As String, ByVal data As DateTime, ByVal modulo As String, ByVal vista As String, ByVal entTitulares As List(Of RGPD_LOG_Entidade), ByVal entUtilizador As RGPD_LOG_Entidade, ByVal detalhes As List(Of String))
        Me.New(0, ip, data, modulo, vista, entTitulares, entUtilizador, detalhes)
    End Sub

    Public Sub New(ByVal id As Integer, ByVal ip As String, ByVal data As DateTime, ByVal modulo As String, ByVal vista As String, ByVal entTitulares As List(Of RGPD_LOG_Entidade), ByVal entUtilizador As RGPD_LOG_Entidade, ByVal detalhes As List(Of String))
        Me.Id = id
        Me.IP = ip
        Me.Data = data
        Me.Modulo = modulo
        Me.Vista = vista
        ' Stores the caller's list reference, replacing the property's initial empty list; passing
        ' Nothing leaves EntidadesTitulares Nothing.
        Me.EntidadesTitulares = entTitulares
        Me.EntidadeUtilizador = entUtilizador
        Me.Detalhes = detalhes
    End Sub
    Public Function GetDetalhesAsString() As String
        If Me.Detalhes Is Nothing OrElse Not Me.Detalhes.Any() Then
            Return String.Empty
        End If
        ' Sorting makes the text independent of insertion order, so {"b","a"} gives "a,b"; commas
        ' inside items are not escaped.
        Return String.Join(",", Me.Detalhes.OrderBy(Function(x) x))
    End Function
    Public Sub SetDetalhes(ByVal detalhes As List(Of String))
        Me.Detalhes = detalhes
    End Sub
    Public Sub SetData(ByVal data As DateTime)
        Me.Data = data
    End Sub
    Public Property Id As Integer
    Public Property IP As String
    Public Property Data As DateTime
    Public Property Modulo As String
    Public Property Vista As String
    ''' <summary>
    ''' The initial list is always overwritten, because every constructor assigns this property.
    ''' </summary>
    Public Property EntidadesTitulares As New List(Of RGPD_LOG_Entidade)
    Public Function GetFirstEntidadeTitular() As RGPD_LOG_Entidade
        If Me.EntidadesTitulares Is Nothing Then
            Return Nothing
        End If
        Return Me.EntidadesTitulares.FirstOrDefault()
    End Function
    Public Property EntidadeUtilizador As RGPD_LOG_Entidade
    Public Property Detalhes As List(Of String)
    Public Property Hash As String
    ''' <summary>
    ''' The new record shares the same EntidadesTitulares list and EntidadeUtilizador object, so
    ''' changes through one record show in the other; Hash is not copied.
    ''' </summary>
    Public Function Clone(ByVal vista As String, ByVal detalhes As List(Of String)) As RGPD_Log
        Return New RGPD_Log(Me.Id, Me.IP, Me.Data, Me.Modulo, vista, Me.EntidadesTitulares, Me.EntidadeUtilizador, detalhes)
    End Function
    Public Function Clone(ByVal vista As String) As RGPD_Log
        ' Passes the same Detalhes list reference, so both records share one detail list.
        Return Me.Clone(vista, Me.Detalhes)
    End Function


End Class

End Namespace
