''' <summary>
''' Checks that StringCompression.Compress shortens a long, repetitive text containing non-ASCII
''' characters and that Decompress gives it back exactly.
''' </summary>
Public Class StringCompressionTests

    <Fact>
    Public Sub DecompressGivesBackWhatCompressTook()
        Dim texto As String = "Conexão à base de dados " & New String("x"c, 200)
        Dim comprimido As String = StringCompression.Compress(texto)
        Assert.True(comprimido.Length < texto.Length)
        Assert.Equal(texto, StringCompression.Decompress(comprimido))
    End Sub

End Class
