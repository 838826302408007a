' Holds one person's identifying values (Nome, Nif, BI, Passaporte, Cedula, OutroDocIdent,
' LoginUtilizador) together with integer origin references and free-form DadosExtra.
' ToSimpleString renders them as one line of text, and TemDadosIdentificadores tests whether any
' identifier is present. The shorter constructor and Clone both route through the full
' constructor, with Clone changing only IdReferenciaOriginal.
Namespace RGPD
Public Class RGPD_LOG_Entidade
    ''' <summary>
    ''' All parameters before idOrigem are positional strings, so swapping two of them (for example
    ''' nif and bi) still compiles and silently stores values in the wrong properties.
    ''' </summary>
    Sub New(ByVal nome As String, ByVal nif As String, ByVal bi As String, ByVal passaporte As String, ByVal cedula As String, ByVal outroDoc As String, ByVal idOrigem As Integer, ByVal loginUser As String, ByVal dadosExtra As String, ByVal bdOrigem As Integer)
        Me.New(0, nome, nif, bi, passaporte, cedula, outroDoc, idOrigem, loginUser, dadosExtra, bdOrigem)
    End Sub
    Sub New(ByVal id As Integer, ByVal nome As String, ByVal nif As String, ByVal bi As String, ByVal passaporte As String, ByVal cedula As String, ByVal outroDoc As String, ByVal idOrigem As Integer, ByVal loginUser As String, ByVal dadosExtra As String, ByVal bdOrigem As Integer)
        Me.Id = id
        Me.Nif = nif
        Me.Nome = nome
        Me.BI = bi
        Me.Passaporte = passaporte
        Me.Cedula = cedula
        Me.OutroDocIdent = outroDoc
        Me.IdReferenciaOriginal = idOrigem
        Me.DadosExtra = dadosExtra
        Me.LoginUtilizador = loginUser
        Me.BdOrigem = bdOrigem
    End Sub

    Public Property Id As Integer
    Public Property Nif As String
    Public Property Nome As String
    Public Property BI As String
    Public Property Passaporte As String
    Public Property Cedula As String
    Public Property OutroDocIdent As String
    Public Property IdReferenciaOriginal As Integer
    Public Property DadosExtra As String
    Public Property LoginUtilizador As String

    Public Property BdOrigem As Integer

    ''' <summary>
    ''' Nome is followed by labelled pieces, and empty or Nothing fields are dropped; for example
    ''' Nome "Ana", BI "123", empty Nif and Login "ana" give "Ana, BI: 123, Login: ana".
    ''' OutroDocIdent and DadosExtra never appear, and a Nothing Nome concatenates as empty.
    ''' </summary>
    Public Function ToSimpleString() As String
        Return Me.Nome & _
            GetIfNotNullOrEmpty(Me.BI, "BI") & _
            GetIfNotNullOrEmpty(Me.Nif, "NIF") & _
            GetIfNotNullOrEmpty(Me.Passaporte, "Passaporte") & _
            GetIfNotNullOrEmpty(Me.Cedula, "Cedula") & _
            GetIfNotNullOrEmpty(Me.LoginUtilizador, "Login")
    End Function

    ''' <summary>
    ''' The leading ", " lets each returned piece be appended straight after Nome or after the
    ''' previous piece.
    ''' </summary>
    Private Shared Function GetIfNotNullOrEmpty(ByVal toAdd As String, ByVal title As String) As String
        If String.IsNullOrEmpty(toAdd) Then
            Return ""
        End If
        Return String.Format(", {0}: {1}", title, toAdd)
    End Function

    ''' <summary>
    ''' Only the seven string identifiers count, so DadosExtra and the integer fields are ignored; a
    ''' whitespace-only value counts as present because IsNullOrEmpty does not trim.
    ''' </summary>
    Public Function TemDadosIdentificadores() As Boolean
        Return {Nif, Nome, BI, Passaporte, Cedula, OutroDocIdent, LoginUtilizador}.Any(Function(x) Not String.IsNullOrEmpty(x))
    End Function

    ''' <summary>
    ''' Keeps the same Id and copies every other value, replacing only IdReferenciaOriginal.
    ''' </summary>
    Public Function Clone(ByVal idReferenciaOriginal As Integer) As RGPD_LOG_Entidade
        Return New RGPD_LOG_Entidade(Me.Id, Me.Nome, Me.Nif, Me.BI, Me.Passaporte, Me.Cedula, Me.OutroDocIdent, idReferenciaOriginal, Me.LoginUtilizador, Me.DadosExtra, Me.BdOrigem)
    End Function

End Class
End Namespace
