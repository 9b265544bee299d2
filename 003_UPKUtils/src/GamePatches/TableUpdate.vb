Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace GamePatches
''' <summary>
''' Table updates.
''' </summary>
''' <seealso cref="FileDataBase" />
Public Class TableUpdate(Of TEntry As {New, IFileData})
    Inherits FileDataBase

    Private _originalTableCount As Integer
    Private _entries As IEnumerable(Of TableEntryUpdate(Of TEntry)) = {}

    ''' <summary>
    ''' Initializes a new instance of the <see cref="TableUpdate(Of TEntry)"/> class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="TableUpdate(Of TEntry)"/> class.
    ''' </summary>
    ''' <param name="originalTableCount">The original table count.</param>
    ''' <param name="entries">The entries.</param>
    Public Sub New(ByVal originalTableCount As Integer, ByVal entries As IEnumerable(Of TableEntryUpdate(Of TEntry)))
        ' The original count is stored as given and is not checked against the entries.
        _originalTableCount = originalTableCount
        _entries = entries
    End Sub

    ''' <summary>
    ''' Gets the original table count.
    ''' </summary>
    Public ReadOnly Property OriginalTableCount As Integer
        Get
            Return _originalTableCount
        End Get
    End Property

    ''' <summary>
    ''' Gets the entries.
    ''' </summary>
    Public ReadOnly Property Entries As IEnumerable(Of TableEntryUpdate(Of TEntry))
        Get
            Return _entries
        End Get
    End Property

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        ' The original table count comes before the entry count, and WriteData keeps the same
        ' order.
        _originalTableCount = reader.ReadInt32()

        Dim count As Integer = reader.ReadInt32()
        ' A count of zero or less reads no entries.
        For i As Integer = 0 To count - 1
            Dim entry As New TableEntryUpdate(Of TEntry)()
            entry.Read(reader, profile)
            ' Entries are kept in file order, which WriteData reproduces by index.
            _entries = _entries.Append(entry).ToArray()
        Next
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        writer.WriteInt32(_originalTableCount)

        writer.WriteInt32(_entries.Count)
        For i As Integer = 0 To _entries.Count - 1
            _entries(i).Write(writer, profile)
        Next
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        ' The 8 covers the two Int32 counts. For example, two entries of 21 bytes each give 8 + 42
        ' = 50.
        Return 0 +
            8 +
            _entries.Sum(Function(x) x.GetCalculatedLocalDataSize(profile))
    End Function
End Class
End Namespace
