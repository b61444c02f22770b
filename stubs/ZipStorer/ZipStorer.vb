' Stand-in for ZipStorer, outside code that no registry serves: a small zip writer and
' reader with only the members that BazaBackup calls. Entries are stored or deflated
' (DeflateStream), and each keeps its comment.
Namespace System.IO.Compression
    Public Class ZipStorer
        Public Enum Compression As UShort
            Store = 0
            Deflate = 8
        End Enum

        Public Class ZipFileEntry
            Public FilenameInZip As String
            Public Comment As String
            Friend Method As Compression
            Friend DosTime As UInteger
            Friend Crc32 As UInteger
            Friend CompressedSize As UInteger
            Friend FileSize As UInteger
            Friend HeaderOffset As UInteger
        End Class

        Private ReadOnly zipFile As FileStream
        Private ReadOnly zipComment As String
        Private ReadOnly files As New List(Of ZipFileEntry)

        Private Sub New(ByVal zipStream As FileStream, ByVal comment As String)
            zipFile = zipStream
            zipComment = comment
        End Sub

        Public Shared Function Create(ByVal filename As String, ByVal comment As String) As ZipStorer
            Return New ZipStorer(New FileStream(filename, FileMode.Create, FileAccess.ReadWrite), comment)
        End Function

        ''' <summary>
        ''' Open in this stub reads nothing from the archive and never fails on a file that is not a
        ''' zip, whereas ZipStorer's Open reads the central directory at once and throws on such a
        ''' file.
        ''' </summary>
        Public Shared Function Open(ByVal filename As String, ByVal access As FileAccess) As ZipStorer
            Return New ZipStorer(New FileStream(filename, FileMode.Open, access), String.Empty)
        End Function

        Public Sub AddFile(ByVal method As Compression, ByVal pathname As String, ByVal filenameInZip As String, ByVal comment As String)
            Dim data As Byte() = File.ReadAllBytes(pathname)
            Dim modified As DateTime = File.GetLastWriteTime(pathname)
            Dim entry As New ZipFileEntry With {.Method = method, .FilenameInZip = filenameInZip, .Comment = comment,
                .DosTime = CUInt(CLng(modified.Year - 1980) << 25 Or modified.Month << 21 Or modified.Day << 16 Or modified.Hour << 11 Or modified.Minute << 5 Or modified.Second \ 2),
                .Crc32 = Crc(data), .FileSize = CUInt(data.Length), .HeaderOffset = CUInt(zipFile.Position)}
            If method = Compression.Deflate Then
                Using packed As New MemoryStream()
                    Using deflate As New DeflateStream(packed, CompressionMode.Compress, True)
                        deflate.Write(data, 0, data.Length)
                    End Using
                    data = packed.ToArray()
                End Using
            End If
            entry.CompressedSize = CUInt(data.Length)
            Dim writer As New BinaryWriter(zipFile)
            writer.Write(&H4034B50UI)
            WriteCommonHeader(writer, entry)
            writer.Write(Text.Encoding.UTF8.GetBytes(filenameInZip))
            writer.Write(data)
            files.Add(entry)
        End Sub

        Private Shared Sub WriteCommonHeader(ByVal writer As BinaryWriter, ByVal entry As ZipFileEntry)
            writer.Write(20US) ' version needed to extract
            writer.Write(&H800US) ' names in UTF-8
            writer.Write(CUShort(entry.Method))
            writer.Write(entry.DosTime)
            writer.Write(entry.Crc32)
            writer.Write(entry.CompressedSize)
            writer.Write(entry.FileSize)
            writer.Write(CUShort(Text.Encoding.UTF8.GetByteCount(entry.FilenameInZip)))
            writer.Write(0US) ' extra field length
        End Sub

        Public Function ReadCentralDir() As List(Of ZipFileEntry)
            Dim reader As New BinaryReader(zipFile)
            Dim position As Long = zipFile.Length - 22
            Do ' the end of central directory record, which the zip's comment may follow
                zipFile.Position = position
                If reader.ReadUInt32() = &H6054B50UI Then Exit Do
                position -= 1
            Loop
            zipFile.Position = position + 10
            Dim count As Integer = reader.ReadUInt16()
            zipFile.Position = position + 16
            zipFile.Position = reader.ReadUInt32()
            Dim result As New List(Of ZipFileEntry)
            For i = 1 To count
                zipFile.Position += 10 ' signature, versions, flags
                Dim entry As New ZipFileEntry With {.Method = CType(reader.ReadUInt16(), Compression), .DosTime = reader.ReadUInt32(),
                    .Crc32 = reader.ReadUInt32(), .CompressedSize = reader.ReadUInt32(), .FileSize = reader.ReadUInt32()}
                Dim nameLength As Integer = reader.ReadUInt16()
                Dim extraLength As Integer = reader.ReadUInt16()
                Dim commentLength As Integer = reader.ReadUInt16()
                zipFile.Position += 8 ' disk number, attributes
                entry.HeaderOffset = reader.ReadUInt32()
                entry.FilenameInZip = Text.Encoding.UTF8.GetString(reader.ReadBytes(nameLength))
                zipFile.Position += extraLength
                entry.Comment = Text.Encoding.UTF8.GetString(reader.ReadBytes(commentLength))
                result.Add(entry)
            Next
            Return result
        End Function

        ''' <summary>
        ''' In this stub the entry is written only into a folder that already exists, and the file
        ''' keeps the time of extraction, whereas ZipStorer's ExtractFile creates missing folders,
        ''' sets the entry's modified time on the file and returns a Boolean.
        ''' </summary>
        Public Sub ExtractFile(ByVal entry As ZipFileEntry, ByVal filename As String)
            Dim reader As New BinaryReader(zipFile)
            zipFile.Position = entry.HeaderOffset + 26
            Dim skip As Integer = reader.ReadUInt16() + reader.ReadUInt16() ' name and extra field
            zipFile.Position += skip
            Dim data As Byte() = reader.ReadBytes(CInt(entry.CompressedSize))
            Using output As New FileStream(filename, FileMode.Create)
                If entry.Method = Compression.Deflate Then
                    Using inflate As New DeflateStream(New MemoryStream(data), CompressionMode.Decompress)
                        inflate.CopyTo(output)
                    End Using
                Else
                    output.Write(data, 0, data.Length)
                End If
            End Using
        End Sub

        Public Sub Close()
            If zipFile.CanWrite Then
                Dim writer As New BinaryWriter(zipFile)
                Dim start As Long = zipFile.Position
                For Each entry In files
                    writer.Write(&H2014B50UI)
                    writer.Write(20US) ' version made by
                    WriteCommonHeader(writer, entry)
                    writer.Write(CUShort(Text.Encoding.UTF8.GetByteCount(entry.Comment)))
                    writer.Write(New Byte(7) {}) ' disk number, attributes
                    writer.Write(entry.HeaderOffset)
                    writer.Write(Text.Encoding.UTF8.GetBytes(entry.FilenameInZip))
                    writer.Write(Text.Encoding.UTF8.GetBytes(entry.Comment))
                Next
                Dim comment As Byte() = Text.Encoding.UTF8.GetBytes(zipComment)
                writer.Write(&H6054B50UI)
                writer.Write(0UI) ' disk numbers
                writer.Write(CUShort(files.Count))
                writer.Write(CUShort(files.Count))
                writer.Write(CUInt(zipFile.Position - start - 12))
                writer.Write(CUInt(start))
                writer.Write(CUShort(comment.Length))
                writer.Write(comment)
                writer.Flush()
            End If
            zipFile.Close()
        End Sub

        Private Shared Function Crc(ByVal data As Byte()) As UInteger
            Dim value As UInteger = &HFFFFFFFFUI
            For Each octet As Byte In data
                value = value Xor octet
                For bit = 1 To 8
                    value = If((value And 1UI) = 0UI, value >> 1, (value >> 1) Xor &HEDB88320UI)
                Next
            Next
            Return Not value
        End Function
    End Class
End Namespace
