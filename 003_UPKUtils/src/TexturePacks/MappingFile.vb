' Reads and writes a texture pack mapping file: a little-endian Int32 header, a texture entry
' count and that many FTextureEntry records. A header of -1 marks a versioned file and is followed
' by the version number. Any other header value means a legacy file, whose next Int32 is already
' the count. Read replaces the in-memory entries, Write recreates the file from them, and
' ReadEntryCount looks at the count without loading any entries.
Imports UPK.Utils.IO.Readers

Namespace TexturePacks
    Public Class MappingFile

        Public Sub New(mappingfilePath As String)
            ' Empty paths are rejected along with Nothing, and both are reported as
            ' ArgumentNullException.
            If String.IsNullOrEmpty(mappingfilePath) Then
                Throw New ArgumentNullException("mappingfilePath")
            End If
            Me._mappingfilePath = mappingfilePath
        End Sub

        ''' <summary>
        ''' Use for in-memory creation
        ''' </summary>
        ''' <param name="mappingfilePath"></param>
        ''' <param name="textureEntries"></param>
        ''' <remarks></remarks>
        Public Sub New(mappingfilePath As String, textureEntries As IEnumerable(Of FTextureEntry), version As Int32)
            Me.New(mappingfilePath)
            Me._version = version
            ' Each entry writes with the version it was built with, so entries passed here need
            ' this file's version for Write to produce a file Read can load.
            Me._textureEntries.AddRange(textureEntries)
        End Sub

        Public ReadOnly Property TextureEntries As IEnumerable(Of FTextureEntry)
            Get
                Return Me._textureEntries
            End Get
        End Property

        Public ReadOnly Property Version As Integer
            Get
                Return Me._version
            End Get
        End Property

        Public Function ReadEntryCount() As Int32
            Dim result As Int32 = 0
            Using reader As New UUncompressedBinaryReader(New System.IO.FileInfo(Me._mappingfilePath), 0,
                                                          IO.Endianness.LittleEndian)
                ' Example: header -1, 2, 7 gives 7, and header 0, 7 also gives 7, since a legacy
                ' header is followed directly by the count.
                If reader.ReadInt32() = GameIntVersionSupportValue Then
                    reader.ReadInt32() 'versioning
                End If
                result = reader.ReadInt32
            End Using
            Return result
        End Function

        Public Sub Read()
            Me._textureEntries.Clear()
            Using reader As New UUncompressedBinaryReader(New System.IO.FileInfo(Me._mappingfilePath), 0,
                                                          IO.Endianness.LittleEndian)
                If reader.ReadInt32() = GameIntVersionSupportValue Then
                    Me._version = reader.ReadInt32
                Else
                    Me._version = LegacyVersion
                End If
                ' The count is read once when the loop starts, and a count of zero or less yields
                ' no entries.
                For i As Integer = 0 To reader.ReadInt32() - 1
                    Dim entry As New FTextureEntry(Me._version)
                    entry.Read(reader)
                    Me._textureEntries.Add(entry)
                Next
            End Using
        End Sub

        Public Sub Write()
            Using stream As New System.IO.FileStream(Me._mappingfilePath, System.IO.FileMode.Create)
                Using writer As New IO.Writers.UUncompressedBinaryWriter(stream, IO.DataRange.FromSize(0, 0),
                                                                         IO.Endianness.LittleEndian)
                    ' Legacy files get a placeholder 0 header, which Read treats as legacy because
                    ' it is not -1. A file created with the path-only constructor and never read
                    ' has version 0, so it is written with the -1 marker and version 0.
                    If Me._version = LegacyVersion Then
                        writer.WriteInt32(0)
                    Else
                        writer.WriteInt32(GameIntVersionSupportValue)
                        writer.WriteInt32(Me._version)
                    End If
                    writer.WriteInt32(Me.TextureEntries.Count)
                    For i As Integer = 0 To Me.TextureEntries.Count - 1
                        Me.TextureEntries(i).Write(writer)
                    Next
                End Using
            End Using
        End Sub

        Public Shared LegacyVersion As Integer = 1
        Public Shared CurrentVersion As Integer = 2
        Private Const GameIntVersionSupportValue As Int32 = -1
        Private ReadOnly _mappingfilePath As String
        Private ReadOnly _textureEntries As New List(Of FTextureEntry)
        Private _version As Int32
    End Class
End Namespace
