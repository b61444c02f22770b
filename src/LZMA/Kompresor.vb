Namespace LZMA
    ' Datoteka .lzma: 5 bajtova svojstava kodera, duljina (8 bajtova, little-endian), zatim LZMA tok.
    Public Class Kompresor
        Public Shared Sub CompressFileLZMA(ByVal strFileIn As String, ByVal strFileOut As String)
            Using ulaz As New IO.FileStream(strFileIn, IO.FileMode.Open, IO.FileAccess.Read), izlaz As New IO.FileStream(strFileOut, IO.FileMode.Create)
                Using koder As New SharpCompress.Compressors.LZMA.LzmaStream(SharpCompress.Compressors.LZMA.LzmaEncoderProperties.Default, False, izlaz)
                    ' The 5 property bytes and then the 8-byte length are written to izlaz before
                    ' any data reaches the encoder, and DecompressFileLZMA reads them back in that
                    ' same order.
                    izlaz.Write(koder.Properties, 0, 5)
                    izlaz.Write(BitConverter.GetBytes(ulaz.Length), 0, 8)
                    ' The inner Using ends first, so the encoder is disposed while izlaz is still
                    ' open.
                    ulaz.CopyTo(koder)
                End Using
            End Using
        End Sub

        Public Shared Sub DecompressFileLZMA(ByVal strFileIn As String, ByVal strFileOut As String)
            Using ulaz As New IO.FileStream(strFileIn, IO.FileMode.Open, IO.FileAccess.Read)
                Dim svojstva(4) As Byte, duljina(7) As Byte
                ulaz.Read(svojstva, 0, 5)
                ulaz.Read(duljina, 0, 8)
                ' The compressed size is the file length less the 13 header bytes, e.g. 987 for a
                ' 1,000-byte file, and the stored length tells the decoder how many bytes to
                ' produce.
                Using dekoder As New SharpCompress.Compressors.LZMA.LzmaStream(svojstva, ulaz, ulaz.Length - 13, BitConverter.ToInt64(duljina, 0)), izlaz As New IO.MemoryStream()
                    dekoder.CopyTo(izlaz)
                    ' Output is kept in memory and written only once decoding has finished, so a
                    ' failure while decoding leaves strFileOut untouched.
                    IO.File.WriteAllBytes(strFileOut, izlaz.ToArray())
                End Using
            End Using
        End Sub
    End Class
End Namespace
