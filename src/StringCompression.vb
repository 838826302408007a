' Converts text to and from a Base64 string of GZip-compressed UTF-8 bytes, so
' Decompress(Compress(s)) returns s.
Imports System.IO

Public Module StringCompression

  Public Function Compress(ByVal str As String) As String
    Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(str)
    Using ms = New MemoryStream(buffer)
      Using msOutput = New MemoryStream()
        ' The GZipStream must be disposed before ToArray so that its final block and trailer are
        ' written. ToArray still works after disposal closes msOutput.
        Using cmpS = New IO.Compression.GZipStream(msOutput, IO.Compression.CompressionMode.Compress)
          ms.CopyTo(cmpS)
        End Using
        Return Convert.ToBase64String(msOutput.ToArray)
      End Using
    End Using
  End Function

  Public Function Decompress(ByVal str As String) As String
    ' Input that is not valid Base64, or not GZip data, throws instead of returning a value.
    Dim buffer As Byte() = Convert.FromBase64String(str)
    Using ms = New MemoryStream(buffer)
      Using msOut = New MemoryStream()
        Using cmpS = New IO.Compression.GZipStream(ms, IO.Compression.CompressionMode.Decompress)
          cmpS.CopyTo(msOut)
        End Using
        Return System.Text.Encoding.UTF8.GetString(msOut.ToArray)
      End Using
    End Using
  End Function

End Module
