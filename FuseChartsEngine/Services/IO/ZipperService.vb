Imports System.IO
Imports System.IO.Compression
Imports System.Text.Encoding

Namespace Services.IO
''' <summary>
''' Round-trips strings through UTF-16 bytes, GZip and Base64, so XML can be stored as text in PDF
''' metadata or PNG chunks.
''' </summary>
Public Class ZipperService
    Implements IZipper

    Public Function Compress(text As String) As String Implements IZipper.Compress
        Dim retVal As String = ""
        Dim bytes() As Byte = Unicode.GetBytes(text)

        Using mso = New MemoryStream()
            ' The GZip stream must be closed before ToArray so its final block is flushed into
            ' mso. ToArray still works after the MemoryStream is closed.
            Using gs = New GZipStream(mso, CompressionMode.Compress)
                gs.Write(bytes, 0, bytes.Length)
            End Using
            retVal = System.Convert.ToBase64String(mso.ToArray)
        End Using
        Return retVal
    End Function

    Public Function Decompress(text As String) As String Implements IZipper.Decompress
        ' Expects Base64 text of GZip data made by Compress. Other input throws FormatException or
        ' InvalidDataException.
        Dim compressed() As Byte = System.Convert.FromBase64String(text)
        Dim retVal As String = ""
        Using msi = New MemoryStream(compressed)
            Using mso = New MemoryStream()
                Using gs = New GZipStream(msi, CompressionMode.Decompress)
                    gs.CopyTo(mso)
                End Using
                Dim bytes() As Byte = mso.ToArray()
                ' Decoded as UTF-16 to match the encoding Compress uses.
                retVal = Unicode.GetString(bytes)
            End Using
        End Using
        Return retVal
    End Function

End Class
End Namespace
