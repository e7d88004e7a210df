Imports System.IO
Imports SharpCompress.Compressors.LZMA

Namespace LZMA

    ''' <summary>
    ''' Packs one file into the LZMA-alone format and back: 5 property bytes, the original size as
    ''' an 8-byte little-endian number, then the raw LZMA data. SharpCompress does the compression.
    ''' Both methods overwrite the output file and throw on failure; a failure to open the output
    ''' names its path.
    ''' </summary>
    Public Class Kompresor

        Public Shared Sub CompressFileLZMA(ByVal inFile As String, ByVal outFile As String)
            Using ulaz As New FileStream(inFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using izlaz As New FileStream(outFile, FileMode.Create, FileAccess.Write, FileShare.None)
                    Using lzma As New LzmaStream(New LzmaEncoderProperties(), False, izlaz)
                        izlaz.Write(lzma.Properties, 0, 5)
                        izlaz.Write(BitConverter.GetBytes(ulaz.Length), 0, 8)
                        ulaz.CopyTo(lzma)
                    End Using
                End Using
            End Using
        End Sub

        Public Shared Sub DecompressFileLZMA(ByVal inFile As String, ByVal outFile As String)
            Using ulaz As New FileStream(inFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim svojstva(4) As Byte
                Dim velicina(7) As Byte
                If ulaz.Read(svojstva, 0, 5) <> 5 OrElse ulaz.Read(velicina, 0, 8) <> 8 Then
                    Throw New InvalidDataException("Datoteka " & inFile & " nije LZMA arhiva.")
                End If
                Dim duljina As Long = BitConverter.ToInt64(velicina, 0)
                Using izlaz As New FileStream(outFile, FileMode.Create, FileAccess.Write, FileShare.None)
                    Using lzma As New LzmaStream(svojstva, ulaz, ulaz.Length - 13, duljina)
                        lzma.CopyTo(izlaz)
                    End Using
                    If duljina >= 0 AndAlso izlaz.Length <> duljina Then
                        Throw New InvalidDataException("LZMA arhiva " & inFile & " je oštećena.")
                    End If
                End Using
            End Using
        End Sub
    End Class
End Namespace
