' Stand-in for the outside single-file ZIP library ZipStorer: only the members that BazaBackup
' calls, written from its callers. SharpZipLib does the ZIP work and keeps the archive and entry
' comments; the files written are standard PK ZIP files.
Imports SZ = ICSharpCode.SharpZipLib.Zip

Public Class ZipStorer

    Public Enum Compression As UShort
        Store = 0
        Deflate = 8
    End Enum

    ''' <summary>An entry of the central directory.</summary>
    Public Class ZipFileEntry
        Public FilenameInZip As String
        Public Comment As String
        Friend Zapis As SZ.ZipEntry
    End Class

    Private _Pisac As SZ.ZipOutputStream
    Private _Citac As SZ.ZipFile

    ''' <summary>Creates a new archive, replacing an existing file, with the given archive comment.</summary>
    Public Shared Function Create(ByVal filename As String, ByVal comment As String) As ZipStorer
        Dim storer As New ZipStorer()
        storer._Pisac = New SZ.ZipOutputStream(New FileStream(filename, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
        storer._Pisac.SetComment(comment)
        Return storer
    End Function

    ''' <summary>Opens an existing archive for reading; a file that is no ZIP throws.</summary>
    Public Shared Function Open(ByVal filename As String, ByVal access As FileAccess) As ZipStorer
        Dim storer As New ZipStorer()
        storer._Citac = New SZ.ZipFile(New FileStream(filename, FileMode.Open, access, FileShare.Read))
        Return storer
    End Function

    ''' <summary>Adds the file at pathname as the entry filenameInZip.</summary>
    Public Sub AddFile(ByVal method As Compression, ByVal pathname As String, ByVal filenameInZip As String, ByVal comment As String)
        Using izvor As New FileStream(pathname, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim zapis As New SZ.ZipEntry(filenameInZip)
            zapis.Comment = comment
            zapis.DateTime = File.GetLastWriteTime(pathname)
            zapis.Size = izvor.Length
            zapis.CompressionMethod = If(method = Compression.Store, SZ.CompressionMethod.Stored, SZ.CompressionMethod.Deflated)
            _Pisac.PutNextEntry(zapis)
            izvor.CopyTo(_Pisac)
            _Pisac.CloseEntry()
        End Using
    End Sub

    Public Function ReadCentralDir() As List(Of ZipFileEntry)
        Dim lista As New List(Of ZipFileEntry)
        For Each zapis As SZ.ZipEntry In _Citac
            lista.Add(New ZipFileEntry With {.FilenameInZip = zapis.Name, .Comment = zapis.Comment, .Zapis = zapis})
        Next
        Return lista
    End Function

    ''' <summary>Writes the entry to filename, overwriting it. False when the entry holds no file.</summary>
    Public Function ExtractFile(ByVal entry As ZipFileEntry, ByVal filename As String) As Boolean
        If entry Is Nothing OrElse entry.Zapis Is Nothing OrElse Not entry.Zapis.IsFile Then Return False
        Using ulaz As Stream = _Citac.GetInputStream(entry.Zapis)
            Using izlaz As New FileStream(filename, FileMode.Create, FileAccess.Write, FileShare.None)
                ulaz.CopyTo(izlaz)
            End Using
        End Using
        Return True
    End Function

    ''' <summary>Writes the central directory of a new archive and closes the file.</summary>
    Public Sub Close()
        If _Pisac IsNot Nothing Then _Pisac.Close()
        If _Citac IsNot Nothing Then _Citac.Close()
        _Pisac = Nothing
        _Citac = Nothing
    End Sub
End Class
