' Stand-in for C1.C1Zip.C1ZipFile (ComponentOne Zip), writing the archive through System.IO.Compression.
Imports System.IO
Imports System.IO.Compression

Namespace C1.C1Zip

    Public Class C1ZipFile
        Private _stream As FileStream
        Private _zip As ZipArchive

        ''' <summary>Starts a new, empty archive at fileName (an existing file is replaced).</summary>
        Public Sub Create(ByVal fileName As String)
            Close()
            _stream = New FileStream(fileName, FileMode.Create)
            _zip = New ZipArchive(_stream, ZipArchiveMode.Create)
            Entries = New C1ZipEntryCollection(_zip)
        End Sub

        Public Property Entries As C1ZipEntryCollection

        ''' <summary>Finishes the archive and releases the file.</summary>
        Public Sub Close()
            If _zip IsNot Nothing Then _zip.Dispose()
            If _stream IsNot Nothing Then _stream.Dispose()
            _zip = Nothing
            _stream = Nothing
        End Sub
    End Class

    Public Class C1ZipEntryCollection
        Private ReadOnly _zip As ZipArchive

        Friend Sub New(ByVal zip As ZipArchive)
            _zip = zip
        End Sub

        ''' <summary>Stores the file compressed, under its own name without the folder.</summary>
        Public Sub Add(ByVal fileName As String)
            Dim name As String = fileName.Substring(fileName.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
            Dim entry As ZipArchiveEntry = _zip.CreateEntry(name, CompressionLevel.Optimal)
            entry.LastWriteTime = File.GetLastWriteTime(fileName)
            Using src As FileStream = File.OpenRead(fileName), dst As Stream = entry.Open()
                src.CopyTo(dst)
            End Using
        End Sub
    End Class

End Namespace
