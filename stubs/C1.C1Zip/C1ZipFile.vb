' Stand-in for ComponentOne's commercial zip library (C1.C1Zip), which no registry here serves.
' Only the members the updater calls, doing the work through System.IO.Compression.

Public Class C1ZipFile
    Private _entries As C1ZipEntryCollection

    Public Sub Open(ByVal fileName As String)
        _entries = New C1ZipEntryCollection(Path.GetFullPath(fileName))
    End Sub

    Public ReadOnly Property Entries() As C1ZipEntryCollection
        Get
            Return _entries
        End Get
    End Property
End Class

Public Class C1ZipEntry
    Private ReadOnly _fileName As String
    Private ReadOnly _sizeCompressed As Long

    Friend Sub New(ByVal fileName As String, ByVal sizeCompressed As Long)
        _fileName = fileName
        _sizeCompressed = sizeCompressed
    End Sub

    Public ReadOnly Property FileName() As String
        Get
            Return _fileName
        End Get
    End Property

    Public ReadOnly Property SizeCompressed() As Long
        Get
            Return _sizeCompressed
        End Get
    End Property
End Class

Public Class C1ZipEntryCollection
    Implements IEnumerable

    Private ReadOnly _zipFileName As String
    Private ReadOnly _entries As New List(Of C1ZipEntry)

    'Reads the entry list and closes the zip, so that it can be deleted afterwards
    Friend Sub New(ByVal zipFileName As String)
        _zipFileName = zipFileName
        Using archive As ZipArchive = ZipFile.OpenRead(zipFileName)
            For Each entry As ZipArchiveEntry In archive.Entries
                _entries.Add(New C1ZipEntry(entry.FullName, entry.CompressedLength))
            Next
        End Using
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return _entries.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _entries.GetEnumerator()
    End Function

    'Extracts the entry beside the zip file
    Public Sub Extract(ByVal entryName As String)
        Extract(entryName, Path.Combine(Path.GetDirectoryName(_zipFileName), entryName))
    End Sub

    Public Sub Extract(ByVal entryName As String, ByVal destination As String)
        Using archive As ZipArchive = ZipFile.OpenRead(_zipFileName)
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(destination)))
            archive.GetEntry(entryName).ExtractToFile(destination, True)
        End Using
    End Sub
End Class
