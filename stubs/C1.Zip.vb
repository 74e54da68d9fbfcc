' Stand-in for ComponentOne C1Zip, the zip library: reads zip archives through System.IO.Compression.
Imports System.IO.Compression

Namespace C1.C1Zip
    Public Class C1ZipFile
        Private z As ZipArchive
        Public Sub New(path As String)
            z = New ZipArchive(IO.File.OpenRead(path))
        End Sub
        Public Shared Function IsZipFile(path As String) As Boolean
            Try
                Call New C1ZipFile(path).Close()
                Return True
            Catch
                Return False
            End Try
        End Function
        Public ReadOnly Property Entries As C1ZipEntryCollection
            Get
                Return New C1ZipEntryCollection(z.Entries.Select(Function(e) New C1ZipEntry(e)))
            End Get
        End Property
        Public Sub Close()
            z.Dispose()
        End Sub
    End Class

    Public Class C1ZipEntryCollection
        Inherits ObjectModel.ReadOnlyCollection(Of C1ZipEntry)
        Friend Sub New(l As IEnumerable(Of C1ZipEntry))
            MyBase.New(l.ToList())
        End Sub
    End Class

    Public Class C1ZipEntry
        Private e As ZipArchiveEntry
        Friend Sub New(e As ZipArchiveEntry)
            Me.e = e
        End Sub
        Public ReadOnly Property FileName As String
            Get
                Return e.FullName
            End Get
        End Property
        ' The DOS attributes kept in the entry; a name ending in "/" is a folder.
        Public ReadOnly Property Attributes As IO.FileAttributes
            Get
                Return CType(e.ExternalAttributes And &HFFFF, IO.FileAttributes) Or If(e.FullName.EndsWith("/"), IO.FileAttributes.Directory, 0)
            End Get
        End Property
        ''' <summary>
        ''' Always False in this stub, whereas C1Zip reports true for entries that are
        ''' password-protected.
        ''' </summary>
        Public ReadOnly Property IsEncrypted As Boolean = False
        Public Sub Extract(path As String)
            Using s = e.Open(), f = IO.File.Create(path)
                s.CopyTo(f)
            End Using
        End Sub
    End Class
End Namespace
